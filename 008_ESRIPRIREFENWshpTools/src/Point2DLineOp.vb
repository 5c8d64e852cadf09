' Computes a watershed parameter by reading a raster cell value at a point placed along a drainage
' line, at a fraction of the line's length measured from the outlet. Evaluate (local watershed)
' and GetGlobalParameter (whole watershed) each take a feature from the supporting data collection
' and pass it to ExtractPointValue with a flag saying which case applies. ExtractPointValue finds
' the raster and line layers among the field's layers and selects the line whose DrainID equals
' the feature's HYDROID. It samples the raster under the computed point, optionally scales the
' value and stores it in the field. Messages accumulate in the collection's "MSG" entry, and the
' outcome is returned as an esriprocStatus code.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem.ComReleaser
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Runtime.InteropServices

''' <summary>
''' The Guid and ProgId register the class for COM; ClassId repeats the same Guid string.
''' </summary>
<Guid("39714971-7a75-4f61-a7d3-ef6d218f7657")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ESRI.PRIREFEN.WSHPTools.Point2DLineOp")> _
Public Class Point2DLineOp
    Implements IWSHParamOp
    ''' <summary>
    ''' Set from the "PROGMGR" entry of the supporting data on every ExtractPointValue call, so it
    ''' holds whichever manager was passed last.
    ''' </summary>
    Private pApProgmgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr
    Public Const ClassId As String = "39714971-7a75-4f61-a7d3-ef6d218f7657"
    Public Const InterfaceId As String = "b6257222-8d35-4c2d-b49b-f9fec8166661"
    Public Const EventsId As String = "fa09cd15-3717-4706-bbb8-e5acc53a955c"

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Local case: samples along the line of the "LOCALFEATURE" entry; the raster, zonal raster,
    ''' polygon and messages arguments are not read. A missing dSupportingData raises inside the Try
    ''' and yields esriProcessFailed.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Try
            Evaluate = esriprocStatus.esriProcessSucceeded
            Dim pFLocal As IFeature
            Dim bSearchGlobal As Boolean = False
            pFLocal = dSupportingData.GetValue("LOCALFEATURE")
            Evaluate = ExtractPointValue(pApField, pFLocal, dSupportingData, bSearchGlobal)
            Return Evaluate
        Catch ex As Exception
            Evaluate = esriprocStatus.esriProcessFailed
        End Try

    End Function
    ''' <summary>
    ''' Global case: uses the "MFEATURE" entry and sets bGlobal so that a missing line is always an
    ''' error.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
        Try
            GetGlobalParameter = esriprocStatus.esriProcessSucceeded
            Dim pFGlobal As IFeature
            Dim bSearchGlobal As Boolean = True
            pFGlobal = dSupportingData.GetValue("MFEATURE")
            GetGlobalParameter = ExtractPointValue(pApField, pFGlobal, dSupportingData, bSearchGlobal)
            Return GetGlobalParameter
        Catch ex As Exception
            GetGlobalParameter = esriprocStatus.esriProcessFailed
        End Try
    End Function

    ''' <summary>
    ''' Returns esriProcessSucceeded or esriProcessFailed and writes the result into pApField.Value.
    ''' dSupportingData is late-bound and must provide GetValue, GetValueString and SetValue for the
    ''' "MSG", "PROGMGR" and "MFEATURE" keys.
    ''' </summary>
    Private Function ExtractPointValue(ByRef pApField As ApField, ByRef pMFeature As IFeature, ByRef dSupportingData As Object, Optional ByRef bGlobal As Boolean = False) As Short
        Dim sMsg, sLongMesg As String
        Dim iProcessorStatus As Short
        Dim sSearch As String
        Dim pInLineLayer As IFeatureLayer
        Dim pLineFeatureCursor As IFeatureCursor
        Dim pLineFeature As IFeature
        Dim pLineClass As IFeatureClass
        Dim pInRaster As IRasterLayer
        iProcessorStatus = esriprocStatus.esriProcessSucceeded
        Dim eUnitUnknown As esriUnits = -9999
        Dim dRasterToShapeLinRatio As Double = 1
        Dim dRasterToShapeAreaRatio As Double = 1
        Dim eOutputUnits As esriUnits = esriUnits.esriUnknownUnits
        Dim sOutputUnits As String
        Dim dCumulativeDistanceFromOutlet As Double
        Dim sCumulativeDistanceFromOutlet As String
        Dim sTotalLengthField As String
        Dim pApLayers As ApLayers
        Dim pApLayer As ApLayer
        Dim sLineLayerKey As String
        Dim sRasterKey As String
        Dim pRasterLayer As ApLayer
        Dim pInFeatureLayer As ApLayer
        Dim sPointValue As String
        Dim dPointValue As Double
        Dim sZFactor As String 'Linear unit conversion
        Dim eLengthUnit As esriUnits 'Linear unit conversion
        Dim pErrorMsg As String
        Dim pQfilt As IQueryFilter
        Dim pClassFeature As IFeature
        Dim pLine As ICurve
        Dim pPoint As IPoint
        Dim pIdentify As IArray
        Dim pRasterIdentifyObj As IRasterIdentifyObj
        Dim pGeodataset As IGeoDataset
        Dim sPoint As String
        Dim pApAoParams As dCollection 'values can be passed as ancillary parameters to the AO. For example, if the tag of the ApField is POINT, a parameter POINT=1 can be included in the XML
        Dim rPoint As ExtractParams
        ' Used only for the optional unit conversion near the end.
        rPoint = New ExtractParams
        Try
            pApLayers = pApField.ApLayers

            ExtractPointValue = esriprocStatus.esriProcessSucceeded
            iProcessorStatus = esriprocStatus.esriProcessSucceeded
            ' Starts from the message text already in the collection, so new lines are appended to
            ' earlier messages rather than replacing them.
            sLongMesg = CType(dSupportingData.GetValueString("MSG"), String)

            pApAoParams = pApField.GetAdditionalParams()
            ' POINT is read from the field's additional parameters; an absent or non-numeric value
            ' means 0, the outlet end of the line.
            sPoint = pApAoParams.GetValueString("POINT")
            If IsNumeric(sPoint) Then
                dPointValue = CType(sPoint, Double)
                ' Bounds are inclusive: 0 and 1 pass, while 1.5 or -0.2 fail.
                If dPointValue < 0 Or dPointValue > 1 Then
                    iProcessorStatus = esriprocStatus.esriProcessFailed
                    sLongMesg = sLongMesg & vbCrLf & "POINT is defined as ratio of total line length from the outlet and should be defined a value between 0 and 1."
                    ' GoTo out of the Try still runs the Finally block, so the message is saved
                    ' before the cleanup label sets the return status.
                    GoTo cleanup
                End If
            Else
                dPointValue = 0
            End If

            If pApLayers Is Nothing Then
                iProcessorStatus = esriprocStatus.esriProcessFailed
                sLongMesg = sLongMesg & vbCrLf & "Point cannot be defined. Input Line Layer not defined in the XML."
                GoTo cleanup
            End If


            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            Dim pUtils As utils
            pUtils = pApProgmgr.pUtils

            ' Accepted layer sets are exactly 2 layers, or 3 when one is tagged RelatedParams; 3
            ' layers without that tag fail here.
            If (pApField.ApLayers.Count <> 2) AndAlso _
                (Not (pApField.ApLayers.Count = 3 And Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing)) Then
                'Errror, one of the input layers with tagname 1 or 2 is not defined or defined mulitple times 
                iProcessorStatus = esriprocStatus.esriProcessFailed
                sLongMesg = sLongMesg & vbCrLf & "2 input layers are needed to extract the raster value at 2 points along the line."
                GoTo cleanup
            End If

            sTotalLengthField = ""
            sRasterKey = ""
            sLineLayerKey = ""
            ' The tag name is held temporarily in sTotalLengthField. RelatedParams is skipped by a
            ' trimmed, case-insensitive comparison, and keys are assigned by layer type. If two
            ' layers share a type, the later one in the enumeration wins.
            For Each pApLayer In pApField.ApLayers.Values()
                sTotalLengthField = pApLayer.TagName
                If Not Trim(UCase(sTotalLengthField)) = Trim(UCase("RelatedParams")) Then
                    If pApLayer.LayerType = ApLayer.ApLayerType.apFeatureLayer Then
                        sLineLayerKey = sTotalLengthField
                    ElseIf pApLayer.LayerType = ApLayer.ApLayerType.apRasterLayer Then
                        sRasterKey = sTotalLengthField
                    End If
                End If
            Next

            ' Catches 2 layers of the same type, which pass the count check but leave one key
            ' empty.
            If sRasterKey = "" Or sLineLayerKey = "" Then
                'Errror, one of the input layers with tagname 1 or 2 is not defined or defined mulitple times 
                iProcessorStatus = esriprocStatus.esriProcessFailed
                sLongMesg = sLongMesg & vbCrLf & "2 input layers are needed to extract the raster value at 2 points along the line."
                GoTo cleanup
            End If

            pRasterLayer = pApLayers.GetApLayerByTagName(sRasterKey)
            If pRasterLayer Is Nothing Then
                'The raster layer is needed to get the cell value to measure total line length - the tagname is 1 by default
                'This should not happen since the vaibility of the layer is checked first
                iProcessorStatus = esriprocStatus.esriProcessFailed
                sLongMesg = sLongMesg & vbCrLf & "Point extraction cannot be performed. Raster to extract is not defined in the XML."
                GoTo cleanup
            End If

            pInRaster = pRasterLayer.pLayer ' direct dynamic casting will cause compilation error otherwise

            pInFeatureLayer = pApLayers.GetApLayerByTagName(sLineLayerKey)
            If pInFeatureLayer Is Nothing Then
                'The Feature layers to extract the value at 2 points along the linear feature, the key is 2 by default
                'This should not happen since the vaibility of the layer is checked first
                iProcessorStatus = esriprocStatus.esriProcessFailed
                sLongMesg = sLongMesg & vbCrLf & pApField.Name & " cannot be computed. Input LineLayer" & sLineLayerKey & " is not defined in the XML."
                GoTo cleanup
            End If
            pInLineLayer = pInFeatureLayer.pLayer
            pLineClass = pInLineLayer.FeatureClass
            'Adjust the index of the fields in the related line layer
            pInFeatureLayer.Fields.UpdateFieldsIndex(pLineClass)
            ' The HYDROID value is concatenated unquoted into the filter, so a HYDROID of 42 gives
            ' "DrainID = 42". A missing field makes FindField return -1, and the Value call then
            ' throws into the Catch.
            Dim iFieldPos As Integer = pMFeature.Class.FindField("HYDROID")
            Dim sHydroID As Object
            sHydroID = pMFeature.Value(iFieldPos)
            pQfilt = New QueryFilter

            pQfilt.WhereClause = "DrainID = " & sHydroID & ""
            pLineFeatureCursor = pLineClass.Search(pQfilt, False)

            ' Only the first matching line is used; any further lines with the same DrainID are
            ' ignored.
            pLineFeature = pLineFeatureCursor.NextFeature
            If pLineFeature Is Nothing Then
                ' In the local case, a feature that differs from MFEATURE (a lateral component)
                ' gets -9999 with a success status. A missing line for MFEATURE itself is an
                ' error.
                If Not bGlobal Then
                    pClassFeature = dSupportingData.GetValue("MFEATURE")
                    If pMFeature.OID <> pClassFeature.OID Then
                        pApField.Value = -9999 'there is not line for the lateral components
                        GoTo cleanup
                    Else
                        iProcessorStatus = esriprocStatus.esriProcessFailed
                        sLongMesg = sLongMesg & vbCrLf & pApField.Name & " cannot be computed. There is no feature in " & pLineClass.AliasName & " with DrainID= " & sHydroID & "."
                        GoTo cleanup
                    End If
                Else
                    iProcessorStatus = esriprocStatus.esriProcessFailed
                    sLongMesg = sLongMesg & vbCrLf & pApField.Name & " cannot be computed. There is no feature in " & pLineClass.AliasName & " with DrainID= " & sHydroID & "."
                    GoTo cleanup
                End If
            End If

            ' ShapeCopy leaves the stored geometry untouched. A null or empty shape leaves
            ' sPointResult empty, which later exits with success and no value written.
            pLine = pLineFeature.ShapeCopy
            Dim sPointResult As String = ""
            If Not pLine Is Nothing Then

                If Not pLine.IsEmpty Then
                    pPoint = New ESRI.ArcGIS.Geometry.Point

                    ' The distance is a ratio because asRatio is True, and it is taken as 1 -
                    ' POINT, which treats the line's end as the outlet. POINT 0.25 queries 75% of
                    ' the length from the line's start; POINT 0 queries the end point.
                    pLine.QueryPoint(esriSegmentExtension.esriNoExtension, 1 - dPointValue, True, pPoint)

                    ' The raster layer is queried through IIdentify; only the first returned
                    ' element is used, and its MapTip carries the cell value as text.
                    pIdentify = CType(pInRaster, IIdentify).Identify(pPoint)

                    If Not pIdentify Is Nothing Then
                        pRasterIdentifyObj = pIdentify.Element(0)

                        If Not pRasterIdentifyObj.MapTip = "NoData" Then
                            sPointResult = pRasterIdentifyObj.MapTip
                        Else
                            iProcessorStatus = esriprocStatus.esriProcessFailed
                            sLongMesg = sLongMesg & vbCrLf & "Nodata under point along line with DrainID " & sHydroID & "."
                            GoTo cleanup
                        End If

                    Else
                        iProcessorStatus = esriprocStatus.esriProcessFailed
                        sLongMesg = sLongMesg & vbCrLf & "No raster found under point for line with DrainID " & sHydroID & "."
                        GoTo cleanup
                    End If

                End If
            End If
            'if no line - buffer is needed to create this result
            If IsNumeric(sPointResult) Then
                dPointValue = CType(sPointResult, Double)
            Else
                GoTo cleanup
            End If
            'Convert value if needed

            dRasterToShapeAreaRatio = 1 'default value is one i.e, no conversion
            dRasterToShapeLinRatio = 1 ' default value is one i.e, no conversion
            ' UNITS is optional; when it is empty both ratios stay 1 and the cell value passes
            ' through unchanged.
            sOutputUnits = CType(pApAoParams.GetValueString("UNITS"), String)
            pGeodataset = pInRaster
            If Not sOutputUnits = "" Then
                ' The ratios are returned ByRef, along with sZFactor text that is later appended
                ' to the message.
                rPoint.GetDatasetLinearUnitConv(pGeodataset, sOutputUnits, dRasterToShapeLinRatio, dRasterToShapeAreaRatio, sZFactor)
            End If

            ' Both ratios multiply the value: a cell value of 15 with a linear ratio of 2 and an
            ' area ratio of 1 stores 30.
            dPointValue = dPointValue * dRasterToShapeLinRatio * dRasterToShapeAreaRatio
            pApField.Value = dPointValue

            ExtractPointValue = esriprocStatus.esriProcessSucceeded

        Catch ex As Exception
            ' Unexpected errors usually arrive with iProcessorStatus still successful, so the
            ' exception text is reported. The global or local wording appears only when no earlier
            ' message text exists.
            ExtractPointValue = esriprocStatus.esriProcessFailed
            If bGlobal Then
                pErrorMsg = "global"
            Else
                pErrorMsg = "local"
            End If
            If iProcessorStatus = esriprocStatus.esriProcessSucceeded Then
                If sLongMesg = "" Then
                    sLongMesg = "Error when computing parameter " & pApField.TagName & " for the " & pErrorMsg & " watershed: " & ex.Message & "."
                Else
                    sLongMesg = sLongMesg & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & "."
                End If
            Else
                If sLongMesg = "" Then
                    sLongMesg = "Error when computing parameter " & pApField.TagName & " for the " & pErrorMsg & " watershed: " & sMsg & "."
                Else
                    sLongMesg = sLongMesg & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & sMsg & "."
                End If
            End If
        Finally
            ' Runs on every exit path, including the GoTo jumps, so the collection always receives
            ' the accumulated message.
            If Not sZFactor = "" Then sLongMesg = sLongMesg & vbCrLf & sZFactor
            dSupportingData.SetValue(sLongMesg, "MSG")
            pInLineLayer = Nothing
            If Not pLineFeatureCursor Is Nothing Then
                ' The cursor is a COM object and is released explicitly rather than waiting for
                ' garbage collection.
                Runtime.InteropServices.Marshal.ReleaseComObject(pLineFeatureCursor)
                pLineFeatureCursor = Nothing
            End If

        End Try
cleanup:
        ' Reached after the Try completes or through GoTo. A recorded failure overrides the return
        ' value, while the Catch path has already set esriProcessFailed itself.
        If iProcessorStatus = esriprocStatus.esriProcessFailed Then ExtractPointValue = iProcessorStatus
        Return ExtractPointValue
    End Function


End Class
