' Computes a watershed parameter as the Z elevation of a 3D line at a chosen fraction of the
' line's length, optionally converted to another length unit. Evaluate takes the local feature
' from the supporting-data collection and passes it to ExtractPointValue. ExtractPointValue finds
' the line whose DrainID equals the feature's HYDROID and samples its Z. It converts the result
' and writes it to the ApField as a string. Error text is appended to the "MSG" entry of the
' supporting data, and the function returns 1 on any failure and 0 on success.
Option Explicit On
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports atcUtility
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
''' <summary>
''' A COM-registered parameter operation that the IWSHParamOp framework calls through Evaluate; its
''' registration uses the three GUID constants below.
''' </summary>
<ComClass(Point3DLineOp.ClassId, Point3DLineOp.InterfaceId, Point3DLineOp.EventsId), ProgId("ESRI.PRIREFEN.WSHPTools.Point3DLineOp")> Public Class Point3DLineOp
    Implements IWSHParamOp

    ''' <summary>
    ''' These GUIDs feed the ComClass attribute, so changing any of them changes the COM identity
    ''' that clients bind to.
    ''' </summary>
    Public Const ClassId As String = "7fff2f3f-fe05-4077-82d1-e6c38dd35fdd"
    Public Const InterfaceId As String = "582e7a77-c137-4c05-b2b7-25aac0f65a2a"
    Public Const EventsId As String = "7a10200e-5489-4585-b806-6f9ee6a020be"

    ''' <summary>
    ''' Program manager taken from the "PROGMGR" supporting-data entry on each ExtractPointValue
    ''' call; it is stored at class level, so it holds the most recent caller's value.
    ''' </summary>
    Dim pApProgmgr As ApProgworkMgr

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns 0 on success and 1 on failure; any exception, including a missing "LOCALFEATURE"
    ''' entry or a Nothing dSupportingData, is caught here and turned into 1.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Try
            Evaluate = 0


            Dim pLocalFeature As IFeature
            Dim boolGlobal As Boolean = False
            pLocalFeature = CObj(dSupportingData.GetValue("LOCALFEATURE"))
            ' The global flag is always False on this path, so ExtractPointValue uses its
            ' local-watershed branches, such as the -9999 fallback.
            Evaluate = ExtractPointValue(pApField, pLocalFeature, dSupportingData, boolGlobal)


        Catch ex As Exception
            Evaluate = 1
        End Try
    End Function

    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter

    End Function

    ''' <summary>
    ''' Result codes are 0 for success and 1 for failure. Early Exit Function returns still run the
    ''' Finally block, which forces 1 when iErr is set and stores sMsg back into "MSG".
    ''' </summary>
    Private Function ExtractPointValue(ByRef pApField As ApField, ByRef pMFeature As IFeature, ByRef dSupportingData As Object, Optional ByRef bglobal As Boolean = False) As Short
        Dim pApLayers As ApLayers
        Dim sMsg As String

        Dim iErr As Short
        Dim sTmp As String
        Dim sTmp2 As String

        Dim pSpRef As ISpatialReference
        Dim dPointValueOnLine As Double
        Dim pLineFeatureLayer As IFeatureLayer
        Dim pLinearUnit As ILinearUnit
        Dim pAngularUnit As IAngularUnit
        Dim unitconvertor As UnitConvertor

        Dim sLineParam As String
        Dim sfeatureID As String
        Dim pCurve As ICurve
        Dim pFCursor As IFeatureCursor

        Dim pApParams As dCollection
        Dim pExtractparams As ExtractParams
        Dim pApLayer As ApLayer
        Dim pApLayer2 As ApLayer
        Dim pApLayer2TagName As String
        Dim sLineLayerTag As String
        Dim sPointValue As String
        Dim pFeat As IFeature
        Try
            pApLayers = pApField.ApLayers

            ExtractPointValue = 0

            'init
            iErr = 0
            ' Messages accumulate onto whatever text earlier operations left in "MSG", joined by
            ' line breaks.
            sMsg = CStr(dSupportingData.GetValueString("MSG"))

            Dim strpoint As String = ""
            Dim delimiter As String = ";"
            Dim qualifier As String = "="
            Dim bHasMCoordinate As Boolean = False
            ' The local delimiter and qualifier values are passed to parse the field's extra
            ' parameters, such as POINT and UNITS, from "key=value;" text.
            pApParams = pApField.GetAdditionalParams(strpoint, delimiter, qualifier, bHasMCoordinate)
            sPointValue = CStr(pApParams.GetValueString("POINT", ""))
            ' A non-numeric or absent POINT falls back to 0, while a numeric value outside 0..1 is
            ' rejected.
            If IsNumeric(sPointValue) Then
                dPointValueOnLine = CDbl(sPointValue)
                If dPointValueOnLine < 0 Or dPointValueOnLine > 1 Then
                    iErr = 1
                    sMsg = sMsg & vbCrLf & "POINT is defined as ratio of total line length from the outlet and should be defined a value between 0 and 1."
                    Exit Function
                End If
            Else
                dPointValueOnLine = 0
            End If

            If pApLayers Is Nothing Then
                iErr = 1
                sMsg = sMsg & vbCrLf & "Point location cannot be defined. Input Line Layer not defined in the XML."
                Exit Function
            End If

            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            Dim pUtils = pApProgmgr.pUtils

            ' Accepts either exactly one layer, or two layers when one of them is tagged
            ' "RelatedParams"; any other layer setup fails.
            If pApField.ApLayers.Count <> 1 AndAlso Not (pApField.ApLayers.Count = 2 And Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing) Then
                iErr = 1
                sMsg = sMsg & vbCrLf & "1 input layer is needed to extract the elevation value at 2 points along the 3D line."
                Exit Function
            End If

            pApLayer2TagName = ""
            sLineLayerTag = ""
            ' If several non-RelatedParams feature layers exist, the last one in the iteration
            ' order wins.
            For Each pApLayer2 In pApField.ApLayers.Values
                pApLayer2TagName = pApLayer2.TagName
                If Trim(UCase(pApLayer2TagName)) <> Trim(UCase("RelatedParams")) AndAlso pApLayer2.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                    sLineLayerTag = pApLayer2TagName
                End If
            Next

            If sLineLayerTag = "" Then
                iErr = 1
                sMsg = sMsg & vbCrLf & "1 input layer is needed to extract the elevation value at 2 points along the 3D line."
                Exit Function
            End If

            'Get the input line Featuer class
            pApLayer = pApLayers.GetApLayerByTagName(sLineLayerTag)
            If pApLayer Is Nothing Then
                iErr = 1
                sMsg = sMsg & vbCrLf & pApField.Name & " cannot be computed. Input LineLayer" & sLineLayerTag & " is not defined in the XML."
                Exit Function
            End If
            pLineFeatureLayer = pApLayer.pLayer

            Dim pInputPointFC As IFeatureClass
            pInputPointFC = pLineFeatureLayer.FeatureClass
            ' Refreshes the layer's cached field indexes against the actual feature class before
            ' its features are read.
            pApLayer.Fields.UpdateFieldsIndex(pInputPointFC)

            Dim iMasterFeatureOID As Integer
            ' The master feature's HYDROID is the key that links it to a line through the line's
            ' DrainID field.
            iMasterFeatureOID = pMFeature.Class.FindField("HYDROID")
            Dim sMasterFeatureID As Object
            sMasterFeatureID = pMFeature.Value(iMasterFeatureOID)

            Dim pQF1 As IQueryFilter
            pQF1 = New QueryFilter
            ' CLng requires a numeric HYDROID; a non-numeric value throws and ends in the Catch
            ' block.
            pQF1.WhereClause = "DrainID = " & CLng(sMasterFeatureID) & ""
            ' Only the first matching line is used; any further lines with the same DrainID are
            ' ignored.
            pFCursor = pInputPointFC.Search(pQF1, False)
            pFeat = pFCursor.NextFeature
            If pFeat Is Nothing Then
                If bglobal = False Then
                    Dim pLocalFeature As IFeature
                    pLocalFeature = CObj(dSupportingData.GetValue("MFEATURE"))

                    ' When the master feature is not the local "MFEATURE", a missing line is not
                    ' an error: the value becomes -9999 and the function returns 0.
                    If pMFeature.OID <> pLocalFeature.OID Then
                        pApField.Value = CStr(-9999)
                        Exit Function
                    End If

                    iErr = 1
                    sMsg = sMsg & vbCrLf & pApField.Name & " cannot be computed. There is no feature in " & pInputPointFC.AliasName & " with DrainID= " & sMasterFeatureID & "."
                    Exit Function


                Else
                    iErr = 1
                    sMsg = sMsg & vbCrLf & pApField.Name & " cannot be computed. There is no feature in " & pInputPointFC.AliasName & " with DrainID= " & sMasterFeatureID & "."
                    Exit Function

                End If
            End If

            ' ShapeCopy must be a curve; a point or other non-curve shape fails the conversion and
            ' is reported through the Catch block.
            pCurve = pFeat.ShapeCopy
            Dim d3D As Double
            Dim pPoint As IPoint
            sTmp = ""
            If Not pCurve Is Nothing AndAlso Not pCurve.IsEmpty Then
                pPoint = New PointClass
                ' The distance is a ratio measured from the line's end, because POINT counts from
                ' the outlet. For example, POINT 0.25 samples 75% of the way from the first
                ' vertex, and POINT 0 samples the last vertex.
                pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, 1 - dPointValueOnLine, True, pPoint)
                sTmp = CStr(pPoint.Z)
            End If

            ' sTmp stays empty when the curve is Nothing or empty, so that case is reported as an
            ' unusable shape.
            If IsNumeric(sTmp) = True Then
                d3D = CDbl(sTmp)
            Else
                iErr = 1
                sMsg = sMsg & vbCrLf & pApField.Name & " cannot be computed. The line with DrainID= " & sMasterFeatureID & " has no usable shape."
                Exit Function
            End If

            pExtractparams = New ExtractParams
            Dim dAreaConverionFactor As Double
            Dim pDataSetCon As IDataset
            dAreaConverionFactor = 1
            ' Without a UNITS parameter the factor stays 1, and the raw Z in the layer's own units
            ' is returned.
            sLineParam = CStr(pApParams.GetValueString("UNITS", ""))
            pDataSetCon = pLineFeatureLayer
            If sLineParam <> "" Then
                ' -1 marks "unit unknown". It survives when the spatial reference is Nothing,
                ' matches no case, or yields no unit.
                dAreaConverionFactor = -1
                pSpRef = pCurve.SpatialReference
                dAreaConverionFactor = -1
                If Not pSpRef Is Nothing Then
                    unitconvertor = New UnitConvertor
                    ' Setting the flag to True turns the Select Case below into a "first true
                    ' condition wins" test on the coordinate-system type.
                    bHasMCoordinate = True
                    Select Case bHasMCoordinate
                        Case TypeOf pSpRef Is IProjectedCoordinateSystem Or TypeOf pSpRef Is IProjectedCoordinateSystem2 Or TypeOf pSpRef Is IProjectedCoordinateSystem3
                            ' For projected systems the XY coordinate unit's meters-per-unit is
                            ' applied to Z. For example, a foot-based system gives 0.3048.
                            pLinearUnit = CType(pSpRef, IProjectedCoordinateSystem).CoordinateUnit
                            If Not pLinearUnit Is Nothing Then
                                dAreaConverionFactor = pLinearUnit.MetersPerUnit
                            End If

                        Case TypeOf pSpRef Is IGeographicCoordinateSystem Or TypeOf pSpRef Is IGeographicCoordinateSystem2
                            ' Angular units do not measure Z, so the vertical unit is used when one is set.
                            If TypeOf pSpRef Is ISpatialReference3 AndAlso Not CType(pSpRef, ISpatialReference3).VerticalCoordinateSystem Is Nothing Then
                                pLinearUnit = CType(pSpRef, ISpatialReference3).VerticalCoordinateSystem.CoordinateUnit
                                If Not pLinearUnit Is Nothing Then
                                    dAreaConverionFactor = pLinearUnit.MetersPerUnit
                                End If
                            End If

                        Case TypeOf pSpRef Is IUnknownCoordinateSystem
                            ' Unknown coordinate systems are always rejected, even when UNITS is
                            ' given.
                            dAreaConverionFactor = -1
                    End Select
                End If
                If dAreaConverionFactor = -1 Then
                    If sMsg = "" Then
                        sMsg = "XY coordinate unit for the line layer is not set."
                    Else
                        sMsg = sMsg & vbCrLf & "XY coordinate unit for the line layer is not set."
                    End If
                    ' This failure path returns 1 directly without setting iErr, and it relies on
                    ' the Finally block to store the message.
                    ExtractPointValue = 1
                    Exit Function
                End If


                ' The qualifier variable is reused to hold the trimmed, upper-cased unit code, so
                ' the match ignores case and surrounding spaces.
                qualifier = (Trim(UCase(sLineParam)))
                Select Case qualifier
                    Case "KM"
                        'selected output unit is in KM
                        dAreaConverionFactor = dAreaConverionFactor * unitconvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.KM)
                    Case "M"
                        'No need to convert it to Meters as Length unit is already in meter
                        dAreaConverionFactor = dAreaConverionFactor
                    Case "MI"
                        'selected output unit is in Mi
                        dAreaConverionFactor = dAreaConverionFactor * unitconvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.Mile)
                    Case "FT"
                        'selected output unit is in Ft
                        dAreaConverionFactor = dAreaConverionFactor * unitconvertor.Meter2OtherUnit(UnitConvertor.OtherUnit.Foot)
                    Case Else
                        ' Unsupported unit codes drop even the meters factor, so the raw
                        ' layer-unit Z is returned along with a warning rather than an error.
                        dAreaConverionFactor = 1
                        'No unit check has been performed in this dataset. This warning will be added.
                        If sMsg = "" Then
                            sMsg = "Conversion to unit " & Chr(34) & sLineParam & Chr(34) & " is not handled by the program.  No unit conversion was performed for the parameter " & pApField.TagName & "."
                        Else
                            sMsg = sMsg & vbCrLf & "Conversion to unit " & Chr(34) & sLineParam & Chr(34) & " is not handled by the program.  No unit conversion was performed for the parameter " & pApField.TagName & "."
                        End If
                End Select
                unitconvertor = Nothing
            End If

            ' Worked case: Z = 100 in a foot-based projection with UNITS "M" gives 100 × 0.3048 =
            ' 30.48. With UNITS "KM", that result is further scaled by UnitConvertor's
            ' meter-to-kilometer factor.
            d3D = d3D * dAreaConverionFactor
            pApField.Value = CStr(d3D)
        Catch ex As Exception
            ' When iErr is 0, the message uses the exception text. Otherwise it uses sTmp2, which
            ' no step here ever assigns.
            ExtractPointValue = 1
            If bglobal Then
                sfeatureID = "global"
            Else
                sfeatureID = "local"
            End If
            If iErr = 0 Then
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the " & sfeatureID & " watershed: " & ex.Message & "."
                Else
                    sMsg = sMsg & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & "."
                End If
            Else
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the " & sfeatureID & " watershed: " & sTmp2 & "."
                Else
                    sMsg = sMsg & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & sTmp2 & "."
                End If
            End If
        Finally
            ' Any path that set iErr forces a return of 1 even if nothing was thrown.
            If iErr <> 0 Then ExtractPointValue = 1
            ' The message is stored before the optional sTmp2 is appended, so the appended text
            ' does not reach "MSG".
            dSupportingData.SetValue(sMsg, "MSG")
            If sTmp2 <> "" Then
                sMsg = sMsg & vbCrLf & sTmp2
            End If

            ' The feature cursor is a COM object and is released explicitly on every exit path.
            If pFCursor Is Nothing = False Then
                ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try

    End Function
End Class
