' Computes a slope parameter for one line feature: it samples a raster layer at two points placed
' along the line as fractions of its length and divides the value difference by the distance
' between them. Evaluate and GetGlobalParameter both take the feature from the supporting
' collection under LFEATURE and hand it to ComputeSlope, differing only in the flag they pass.
' ComputeSlope reads the point fractions and optional UNITS from the field's additional
' parameters, checks the input layers, identifies the raster under each point and writes the
' result into the field's Value. Messages build up in the supporting collection's MSG entry, and
' the return code is 0 or 1.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display

'======================================================================================================
''' <summary>
''' COM-visible operator that computes the slope of a line feature from raster values sampled at two
''' fractions of its length.
''' </summary>
<Guid("d60639ca-7292-417e-a3e4-247d52f291c6"), ClassInterface(ClassInterfaceType.None), _
 ProgId("ESRI.PRIREFEN.WSHPTools.Slope2DLineLineOp")> _
Public Class Slope2DLineLineOp
    Implements WshpTools.IWSHParamOp

#Region "COM GUIDs"
    'COM identity of the class and its interfaces
    Public Const ClassId As String = "d60639ca-7292-417e-a3e4-247d52f291c6"
    Public Const InterfaceId As String = "d64373fa-8ee6-49ef-96d3-7d519af6a5c2"
    Public Const EventsId As String = "b5264950-acd0-447a-b44a-ad50c32e1c89"
#End Region

    ''' <summary>
    ''' Set by ComputeSlope from the PROGMGR entry of the supporting data on each call, and
    ''' ComputeSlope takes its utilities object from it.
    ''' </summary>
    Private pApProgmgr As ApFramework.ApProgworkMgr

    'Parameterless constructor so the class can be created through COM
    Public Sub New()
        MyBase.New()
    End Sub

    'Compute the parameter for the line feature
    Public Function Evaluate(ByRef pApField As ApFramework.ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate

        Try

            Evaluate = 0

            'build or acquire the line feature containing the needed information to compute the parameter
            Dim pLineFeature As IFeature
            Dim bGlobal As Boolean = False
            ' dSupportingData is optional in the signature but needed here: if it is Nothing this
            ' call raises and the Catch returns 1.
            pLineFeature = dSupportingData.GetValue("LFEATURE")

            ' ComputeSlope's own 0/1 code becomes the result, and the messages for its failures
            ' are already in MSG.
            Evaluate = ComputeSlope(pApField, pLineFeature, dSupportingData, bGlobal)

        Catch ex As Exception
            Evaluate = 1
        End Try
    End Function

    'Present available global parameters for the operator
    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter

        Try

            GetGlobalParameter = 0

            'build or acquire the line feature containing the needed information to compute the parameter
            Dim pLineFeature As IFeature
            Dim bGlobal As Boolean = True
            pLineFeature = dSupportingData.GetValue("LFEATURE")

            ' Same path as Evaluate, but with the global flag set to True.
            GetGlobalParameter = ComputeSlope(pApField, pLineFeature, dSupportingData, bGlobal)

        Catch ex As Exception
            GetGlobalParameter = 1
        End Try
    End Function

    ''' <summary>
    ''' Writes the slope into pApField.Value and its messages into MSG. Returns 0, or 1 when a check
    ''' fails or an exception is raised.
    ''' </summary>
    Private Function ComputeSlope(ByRef pApField As ApFramework.ApField, ByRef pLineFeature As IFeature, ByRef dSupportingData As Object, Optional ByRef bglobal As Boolean = False) As Short

        Dim pApls As ApFramework.ApLayers

        Dim iEval As Short
        Dim iErr As Short

        Dim strErrMsg As String

        Dim strPrjName As String
        Dim strMxdName As String

        Dim pFeatureCusror As IFeatureCursor

        Try

            pApls = pApField.ApLayers

            iEval = 0
            iErr = 0

            ' Earlier messages are kept and new ones appended, so MSG grows across calls that
            ' share the same collection.
            strErrMsg = dSupportingData.GetValueString("MSG")

            Dim pLDr As Double
            Dim pUDr As Double

            Dim Params As dCollection
            Dim strTemp As String

            Params = pApField.GetAdditionalParams()
            ' Fractions count from the outlet. A missing or non-numeric DOWNSTREAMPOINT defaults
            ' to 0 and UPSTREAMPOINT to 1, so by default the span covers the whole line.
            strTemp = Params.GetValueString("DOWNSTREAMPOINT")

            If IsNumeric(strTemp) Then
                pLDr = CDbl(strTemp)
                ' Bounds are inclusive: 0 and 1 pass, while values such as -0.1 or 1.2 stop the
                ' computation with code 1.
                If (pLDr < 0 Or pLDr > 1) Then
                    iErr = 1
                    strErrMsg = strErrMsg & vbNewLine & "DOWNSTREAMPOINT is defined as ratio of total line length from the outlet and should be defined a value between 0 and 1."
                    ' Exit Try skips the Catch block and goes straight to Finally. The message
                    ' reaches MSG, and the function returns 1.
                    Exit Try
                End If
            Else
                pLDr = 0
            End If

            strTemp = Params.GetValueString("UPSTREAMPOINT")

            If IsNumeric(strTemp) Then
                pUDr = CDbl(strTemp)
                If (pUDr < 0 Or pUDr > 1) Then
                    iErr = 1
                    strErrMsg = strErrMsg & vbNewLine & "UPSTREAMPOINT is defined as ratio of total line length from the outlet and should be defined a value between 0 and 1."
                    Exit Try
                End If
            Else
                pUDr = 1
            End If

            'Check input layers exist
            If pApls Is Nothing Then
                iErr = 1
                strErrMsg = strErrMsg & vbNewLine & "Length cannot be computed. Inputs Line Layer not defined in the XML."
                Exit Try
            End If

            Dim pUtils As ApUtilities

            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            pUtils = pApProgmgr.pUtils

            'Check the single input exists
            If pApField.ApLayers.Count <> 1 AndAlso Not (pApField.ApLayers.Count = 2 And pApField.ApLayers.GetApLayerByTagName("RelatedParams") IsNot Nothing) Then
                iErr = 1
                strErrMsg = strErrMsg & vbNewLine & "1 input layer is needed to extract the elevations at 2 points along the line."
                Exit Try
            End If

            'Find the layer name to be extracted for the point location
            Dim tempApLayerName As String = ""
            Dim VarApLayerName As String = ""

            ' The tag comparison ignores case and surrounding spaces. If several raster layers
            ' qualify, the last one enumerated wins, and non-raster layers are skipped, so a lone
            ' vector layer leaves the name empty.
            For Each pInputApLayer As ApLayer In pApField.ApLayers.Values
                tempApLayerName = pInputApLayer.TagName
                If Not Trim(UCase(tempApLayerName)) = Trim(UCase("RelatedParams")) Then
                    'to avoid control if pApfield is of type RelatedParams which will not be fed by a variable layer
                    If pInputApLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then
                        VarApLayerName = tempApLayerName
                    End If
                End If
            Next

            If VarApLayerName = "" Then
                iErr = 1
                strErrMsg = strErrMsg & vbNewLine & "1 input layer is needed to extract the raster value at 2 points along the line."
                Exit Try
            End If

            'Retrieve the raster layer
            Dim pApLayer As ApLayer = pApls.GetApLayerByTagName(VarApLayerName)

            If pApLayer Is Nothing Then
                iErr = 1
                strErrMsg = strErrMsg & vbNewLine & "Point extraction cannot be performed. Raster to extract is not defined in the XML."
                Exit Try
            End If

            Dim pRasterLayer As IRasterLayer = pApLayer.pLayer

            'Create point feature
            Dim pPoint As IPoint
            Dim pTPoint As IPoint

            Dim distlp As Double = 0

            Dim pGeoDataset As IGeoDataset

            Dim dValLeft As Double
            Dim dValup As Double
            Dim dVal As Double
            Dim StrValDown As String
            Dim StrValUp As String
            Dim InputLineLengthinFeet As Double

            Dim conFactperToFoot As Double
            Dim conFactperUnit As Double
            Dim strUnits As String

            Dim pHydroline As ICurve
            ' If the feature has no shape, or an empty one, both samples are skipped. The strings
            ' then stay empty, and the numeric check below exits with code 0 and no value written.
            pHydroline = pLineFeature.ShapeCopy()
            StrValDown = ""
            StrValUp = ""

            If Not pHydroline Is Nothing Then
                If Not pHydroline.IsEmpty Then
                    pPoint = New Point
                    ' With asRatio True the distance runs from the line's start, while the
                    ' parameters count from the outlet at its end, hence 1 - fraction. With the
                    ' defaults pUDr = 1 and pLDr = 0, the first point is at ratio 0 (the start)
                    ' and the second at ratio 1 (the end); esriNoExtension keeps both points on
                    ' the line.
                    pHydroline.QueryPoint(esriSegmentExtension.esriNoExtension, 1 - pUDr, True, pPoint)
                    pTPoint = New Point
                    pHydroline.QueryPoint(esriSegmentExtension.esriNoExtension, 1 - pLDr, True, pTPoint)

                    Dim pIRIdObjs As IArray

                    ' Identify gives the raster's map tip text for the cell under the point, and
                    ' only the first returned element is read.
                    pIRIdObjs = CType(pRasterLayer, IIdentify).Identify(pPoint)

                    If Not pIRIdObjs Is Nothing Then
                        Dim pRasterInd As IRasterIdentifyObj

                        pRasterInd = pIRIdObjs.Element(0)
                        ' A NoData map tip stops the computation with code 1. This message is
                        ' appended after a space rather than a new line.
                        If pRasterInd.MapTip <> "NoData" Then
                            StrValDown = pRasterInd.MapTip
                        Else
                            iErr = 1
                            strErrMsg = strErrMsg & " Nodata under point along line with OID " & pLineFeature.OID & "."
                            Exit Try
                        End If
                    Else
                        iErr = 1
                        strErrMsg = strErrMsg & " No raster found under point for line with OID " & pLineFeature.OID & "."
                        Exit Try
                    End If

                    pIRIdObjs = CType(pRasterLayer, IIdentify).Identify(pTPoint)

                    If Not pIRIdObjs Is Nothing Then
                        Dim pRasterInd As IRasterIdentifyObj

                        pRasterInd = pIRIdObjs.Element(0)
                        If pRasterInd.MapTip <> "NoData" Then
                            StrValUp = pRasterInd.MapTip
                        Else
                            iErr = 1
                            strErrMsg = strErrMsg & " Nodata under point along line with OID " & pLineFeature.OID & "."
                            Exit Try
                        End If
                    Else
                        iErr = 1
                        strErrMsg = strErrMsg & " No raster found under point for line with OID " & pLineFeature.OID & "."
                        Exit Try
                    End If

                End If
            End If

            ' If either map tip is not a number, the method exits with code 0 and leaves the field
            ' Value unchanged.
            If IsNumeric(StrValDown) And IsNumeric(StrValUp) Then
                dValLeft = CDbl(StrValDown)
                dValup = CDbl(StrValUp)
                ' dVal is the value at the UPSTREAMPOINT position minus the value at the
                ' DOWNSTREAMPOINT position.
                dVal = dValLeft - dValup
                ' The span is the total length times the difference of the two fractions, in the
                ' geometry's length units. For example, length 1000 with fractions 0.9 and 0.1
                ' gives 800.
                InputLineLengthinFeet = pHydroline.Length * (pUDr - pLDr)
            Else
                Exit Try
            End If

            Dim pApExtParams As New ExtractParams
            ' Both factors start at 1, so without UNITS the slope is in raster units per line
            ' length unit.
            conFactperUnit = 1
            conFactperToFoot = 1

            strUnits = Params.GetValueString("UNITS")

            pGeoDataset = pRasterLayer

            'depending on how we want the output
            If strUnits <> "" Then
                ' With UNITS set, the dataset's linear unit is related to feet and then to the
                ' requested unit. strPrjName is passed to both calls and is appended to MSG in
                ' Finally when it is not empty.
                pApExtParams.GetDatasetLinearUnitConv(pGeoDataset, "FT", conFactperToFoot, conFactperUnit, strPrjName, "")
                pApExtParams.GetUnitConv(strUnits, conFactperToFoot, strPrjName)
            End If

            ' A zero or negative span, such as UPSTREAMPOINT below DOWNSTREAMPOINT, skips the
            ' division and leaves Value unchanged while still returning 0. Example: a difference
            ' of 20 over a span of 800 with both factors 1 gives 0.025.
            If InputLineLengthinFeet > 0 Then
                dVal = dVal / InputLineLengthinFeet * conFactperToFoot * conFactperUnit
                pApField.Value = CStr(dVal)
            End If

            iEval = 0

        Catch ex As Exception
            ' Unexpected exceptions return 1. When no earlier check had failed, the exception text
            ' is added to MSG under the field's tag name.
            iEval = 1

            If iErr = 0 Then
                If strErrMsg = "" Then
                    strErrMsg = "Error when computing parameter " & pApField.TagName & ": " & ex.Message & "."
                Else
                    strErrMsg = strErrMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & "."
                End If
            Else
                If strErrMsg = "" Then
                    strErrMsg = "Error when computing parameter " & pApField.TagName & ": " & strMxdName & "."
                Else
                    strErrMsg = strErrMsg & vbNewLine & "Error when computing parameter " & pApField.TagName & ": " & strMxdName & "."
                End If

            End If
        Finally

            If Not strPrjName = "" Then
                strErrMsg = strErrMsg & vbNewLine & strPrjName
            End If

            ' MSG is written back in every outcome inside the Try, including the Exit Try paths,
            ' so callers can read the accumulated text after each call.
            dSupportingData.SetValue(strErrMsg, "MSG")
            If Not pFeatureCusror Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCusror)
                pFeatureCusror = Nothing
            End If
        End Try

        ' A failed check sets iErr without changing iEval, so this line turns it into return code
        ' 1.
        If iErr <> 0 Then iEval = 1
        Return iEval
    End Function

End Class
'======================================================================================================
