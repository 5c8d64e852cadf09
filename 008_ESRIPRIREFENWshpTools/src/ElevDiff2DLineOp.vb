' Computes an elevation difference between two points on a drainage line, reads each elevation
' from a raster, and stores the result in the parameter field. Evaluate works on the local feature
' and GetGlobalParameter on the main feature. Both hand off to ComputeElevDiff, which finds the
' line whose DrainID equals the feature's HYDROID, places the two points by length ratios taken
' from the field's additional parameters, and reads the raster under each point. Messages pile up
' in the "MSG" entry of the supporting data collection, which the Finally block writes back on
' every exit. A return of 0 means success and 1 means failure.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports Microsoft.Office.Interop

''' <summary>
''' No class interface is generated for COM, so COM clients reach this class only through
''' IWSHParamOp; the Guid matches ClassId below.
''' </summary>
<ClassInterface(ClassInterfaceType.None), _
Guid("87a57e96-e742-4066-9dc9-790e6a948ef8"), _
ProgId("ESRI.PRIREFEN.WSHPTools.ElevDiff2DLineOp")> _
Public Class ElevDiff2DLineOp
    Implements IWSHParamOp

    ''' <summary>
    ''' Progress manager, reassigned from the "PROGMGR" entry on each ComputeElevDiff call that gets
    ''' past the first layer check.
    ''' </summary>
    Private pApProgmgr As ApProgworkMgr

    'These GUIDs provide the COM identity for this class 
    'and its COM interfaces. If you change them, existing 
    'clients will no longer be able to access the class.
    Public Const ClassId As String = "87a57e96-e742-4066-9dc9-790e6a948ef8"
    Public Const InterfaceId As String = "2d02ce94-e3db-4b79-bf51-43ae88067af3"
    Public Const EventsId As String = "f69a9e8e-0926-4992-9d41-37cd08c5f2e2"

    ''' <summary>
    ''' Local-watershed entry point: it runs ComputeElevDiff on the "LOCALFEATURE" entry with
    ''' bglobal False, and it does not use the raster, zonal, polygon or messages arguments.
    ''' dSupportingData must be passed even though it is Optional, because calling GetValue on
    ''' Nothing throws and the Catch then returns 1.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Short Implements ESRI.PRIREFEN.WshpTools.IWSHParamOp.Evaluate
        Try
            Dim plocalfeature As IFeature
            Dim nCode As Short
            Dim bglobal As Boolean

            Evaluate = 0

            bglobal = False

            plocalfeature = dSupportingData.GetValue("LOCALFEATURE")
            nCode = ComputeElevDiff(pApField, plocalfeature, dSupportingData, bglobal)

            Evaluate = nCode
        Catch ex As Exception
            Evaluate = 1
        End Try
    End Function

    ''' <summary>
    ''' Global-watershed entry point: same flow as Evaluate, but it uses the "MFEATURE" entry with
    ''' bglobal True, which changes how a missing drainage line is handled and how error messages
    ''' are worded.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pZonalRaster As ESRI.ArcGIS.Geodatabase.IRaster = Nothing, Optional ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements ESRI.PRIREFEN.WshpTools.IWSHParamOp.GetGlobalParameter
        Try
            Dim pMfeature As IFeature
            Dim nCode As Short
            Dim bglobal As Boolean

            bglobal = True
            GetGlobalParameter = 0
            pMfeature = dSupportingData.GetValue("MFEATURE")
            nCode = ComputeElevDiff(pApField, pMfeature, dSupportingData, bglobal)

            GetGlobalParameter = nCode
        Catch ex As Exception
            GetGlobalParameter = 1
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 on success and 1 on failure, and sets the field value only on success or in the
    ''' -9999 case. Early exits leave through Exit Function, so their result is whatever
    ''' ComputeElevDiff holds after Finally (nCode when non-zero). An exception instead falls
    ''' through to the last line and returns nCodeError.
    ''' </summary>
    Private Function ComputeElevDiff(ByRef pApField As ApField, ByRef pMFeature As IFeature, ByRef dSupportingData As Object, Optional ByRef bglobal As Boolean = False) As Short
        Dim sMsg As String
        Dim nCode As Short
        Dim sError As String
        Dim nCodeError As Short
        Dim pApLayers As ApLayers
        Dim sLayerTagName As String
        Dim dElevDiff As Double

        Dim sDownPointString As String
        Dim sUpPointString As String
        Dim dGlobalDownPoint As Double
        Dim dGlobalUpPoint As Double

        Dim sLineTupLayer As String
        Dim sLineTdownLayer As String
        Dim sElevLayer As String
        Dim pApLayerLineTdown, pApLayerElev As ApLayer
        Dim pRasLayerElev As IRasterLayer
        Dim pFeclassLineTdown As IFeatureClass
        Dim nobjectIDFieldIndex As Integer
        Dim pFeatWSLineTdown As IFeature
        Dim pFeatCursor As IFeatureCursor
        Dim pCurveLineTdown As ICurve
        Dim pPointMiddleLine, pPointGlobalGage As IPoint
        Dim pIdentifiedObjects As IArray
        Dim pRasterIdObj As IRasterIdentifyObj
        Dim dElev1, dElev2 As Double
        Dim sElev1, sElev2 As String
        Dim sWatershedType As String

        Dim pElevDiffParams As ExtractParams

        Dim sOutputUnit As String
        Dim dFactor, dLineToRasterFactor As Double
        Dim pGeoDataset As IGeoDataset

        pElevDiffParams = New ExtractParams

        Try
            pApLayers = pApField.ApLayers

            nCode = 0
            ComputeElevDiff = 0

            ' The existing message text is read first so that new lines are appended rather than
            ' replacing it; the Finally block writes sMsg back under "MSG".
            sMsg = dSupportingData.GetValueString("MSG")

            Dim pAdditionalParams As dCollection
            pAdditionalParams = pApField.GetAdditionalParams("", ";", "=", False)

            If pApLayers Is Nothing Then
                nCode = 1
                sMsg = sMsg & vbCrLf & "Length cannot be computed. Inputs Line Layer not defined in the XML."
                Exit Function
            End If
            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            Dim pUtils As ITools3
            pUtils = pApProgmgr.pUtils

            ' Accepts exactly two layers, or three when one of them is tagged RelatedParams. For
            ' example, raster plus line passes, raster plus line plus RelatedParams passes, and
            ' three layers without RelatedParams fail.
            If pApField.ApLayers.Count <> 2 And Not (pApField.ApLayers.Count = 3 And Not (pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing)) Then
                nCode = 1
                sMsg = sMsg & vbCrLf & "2 input layers are needed to extract the raster value at 2 points along the line."
                Exit Function
            End If
            sLineTupLayer = ""
            sElevLayer = ""
            sLineTdownLayer = ""
            '--- cycle through next layers needed to perform the calculation
            For Each pApLayer In pApField.ApLayers.Values

                sLayerTagName = pApLayer.TagName
                If Trim(UCase(sLayerTagName)) <> Trim(UCase("RelatedParams")) Then
                    If (pApLayer.LayerType = ApLayer.ApLayerType.RasterLayer) Then
                        sElevLayer = sLayerTagName
                    ElseIf (pApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer) Then
                        sLineTdownLayer = sLayerTagName
                    End If
                End If
            Next
            If sElevLayer = "" Or sLineTdownLayer = "" Then
                nCode = 1
                sMsg = sMsg & vbCrLf & "2 input layers are needed to extract the raster value at 2 points along the line."
                Exit Function
            End If


            pAdditionalParams = pApField.GetAdditionalParams("", ";", "=", False)
            ' The ratios come from the field's additional parameters, parsed with ";" and "=" as
            ' separators. An absent or non-numeric value falls back to downstream 0 or upstream 1,
            ' meaning the two ends of the line. A numeric value outside 0..1 is an error.
            sDownPointString = pAdditionalParams.GetValueString("DOWNSTREAMPOINT", "")
            If IsNumeric(sDownPointString) Then
                dGlobalDownPoint = CDbl(sDownPointString)
                If dGlobalDownPoint < 0 Or dGlobalDownPoint > 1 Then
                    nCode = 1
                    sMsg = sMsg & vbCrLf & "DOWNSTREAMPOINT is defined as ratio of total line length from the outlet and should be defined a value between 0 and 1."
                    Exit Function
                End If
            Else
                dGlobalDownPoint = 0
            End If
            sUpPointString = pAdditionalParams.GetValueString("UPSTREAMPOINT", "")
            If IsNumeric(sUpPointString) Then
                dGlobalUpPoint = CDbl(sUpPointString)
                If dGlobalUpPoint < 0 Or dGlobalUpPoint > 1 Then
                    nCode = 1
                    sMsg = sMsg & vbCrLf & "UPSTREAMPOINT is defined as ratio of total line length from the outlet and should be defined a value between 0 and 1."
                    Exit Function
                End If
            Else
                dGlobalUpPoint = 1

            End If
            pApLayerElev = pApLayers.GetApLayerByTagName(sElevLayer)
            If pApLayerElev Is Nothing Then
                nCode = 1
                sMsg = sMsg & vbCrLf & "Point extraction cannot be performed. Raster to extract is not defined in the XML."
                Exit Function
            End If

            pRasLayerElev = pApLayerElev.pLayer

            pApLayerLineTdown = pApLayers.GetApLayerByTagName(sLineTdownLayer)
            If pApLayerLineTdown Is Nothing Then
                nCode = 1
                sMsg = sMsg & vbCrLf & pApField.Name & " cannot be computed. Input LineLayer" & sLineTdownLayer & " is not defined in the XML."
                Exit Function
            End If

            pFeclassLineTdown = CType(pApLayerLineTdown.pLayer, IFeatureLayer).FeatureClass
            'just in case
            pApLayerLineTdown.Fields.UpdateFieldsIndex(pFeclassLineTdown)

            ' Links the watershed feature to its line: the feature's HYDROID value is matched
            ' against DrainID in the line layer, and only the first matching line returned by the
            ' cursor is used.
            nobjectIDFieldIndex = pMFeature.Class.FindField("HYDROID")
            Dim pObjectID As Object
            pObjectID = pMFeature.Value(nobjectIDFieldIndex)

            Dim pQueryFilter As IQueryFilter
            pQueryFilter = New QueryFilter
            pQueryFilter.WhereClause = "DrainID = " & pObjectID & ""
            pFeatCursor = pFeclassLineTdown.Search(pQueryFilter, False)
            pFeatWSLineTdown = pFeatCursor.NextFeature()
            ' When no line matches, a local feature that differs from the main feature gets -9999
            ' and the call still returns 0. The main feature itself, and any global call, fails
            ' with a message instead.
            If pFeatWSLineTdown Is Nothing Then
                If bglobal = False Then
                    Dim pLOCALFEATURE As IFeature
                    pLOCALFEATURE = dSupportingData.GetValue("MFEATURE")
                    If pMFeature.OID <> pLOCALFEATURE.OID Then
                        pApField.Value = -9999
                    Else
                        nCode = 1
                        sMsg = sMsg & vbCrLf & pApField.Name & " cannot be computed. There is no feature in " & pFeclassLineTdown.AliasName & " with DrainID= " & pObjectID & "."
                    End If
                    Exit Function
                Else
                    nCode = 1
                    sMsg = sMsg & vbCrLf & pApField.Name & " cannot be computed. There is no feature in " & pFeclassLineTdown.AliasName & " with DrainID= " & pObjectID & "."
                    Exit Function
                End If
            End If
            pCurveLineTdown = pFeatWSLineTdown.ShapeCopy

            sElev1 = ""
            sElev2 = ""
            If Not pCurveLineTdown Is Nothing Then
                If Not pCurveLineTdown.IsEmpty Then
                    pPointMiddleLine = New PointClass()
                    ' Ratios are measured from the outlet, so they are flipped to fractions from
                    ' the curve's start before being passed to QueryPoint. With UPSTREAMPOINT 0.8
                    ' and DOWNSTREAMPOINT 0.1, the points sit at 0.2 and 0.9 of the length, so the
                    ' line's last vertex is treated as the outlet. esriNoExtension keeps both
                    ' points on the curve.
                    pCurveLineTdown.QueryPoint(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, 1 - dGlobalUpPoint, True, pPointMiddleLine)
                    pPointGlobalGage = New PointClass()
                    pCurveLineTdown.QueryPoint(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, 1 - dGlobalDownPoint, True, pPointGlobalGage)

                    ' The MapTip of the first identified object holds the cell value as text. A
                    ' "NoData" tip, or no identified objects at all, stops with code 1.
                    pIdentifiedObjects = CType(pRasLayerElev, IIdentify).Identify(pPointMiddleLine)
                    If Not pIdentifiedObjects Is Nothing Then
                        pRasterIdObj = pIdentifiedObjects.Element(0)

                        If pRasterIdObj.MapTip <> "NoData" Then
                            sElev1 = pRasterIdObj.MapTip
                        Else
                            nCode = 1
                            sMsg = sMsg & vbCrLf & "Nodata under point along line with DrainID " & pObjectID & "."
                            Exit Function
                        End If
                    Else
                        nCode = 1
                        sMsg = sMsg & vbCrLf & " No raster found under point for line with DrainID " & pObjectID & "."
                        Exit Function
                    End If

                    pIdentifiedObjects = CType(pRasLayerElev, IIdentify).Identify(pPointGlobalGage)
                    If Not pIdentifiedObjects Is Nothing Then
                        pRasterIdObj = pIdentifiedObjects.Element(0)

                        If pRasterIdObj.MapTip <> "NoData" Then
                            sElev2 = pRasterIdObj.MapTip
                        Else
                            nCode = 1
                            sMsg = sMsg & vbCrLf & "Nodata under point along line with DrainID " & pObjectID & "."
                            Exit Function
                        End If
                    Else
                        nCode = 1
                        sMsg = sMsg & vbCrLf & " No raster found under point for line with DrainID " & pObjectID & "."
                        Exit Function
                    End If



                End If
            End If
            ' sElev1 comes from the upstream point and sElev2 from the downstream one, so the
            ' difference is positive when upstream is higher; for example, 412.5 - 398.0 gives
            ' 14.5. If the curve was empty, both strings stay "", and the function exits with code
            ' 0 and the field unchanged.
            If IsNumeric(sElev1) And IsNumeric(sElev2) Then
                dElev1 = CDbl(sElev1)
                dElev2 = CDbl(sElev2)
                dElevDiff = dElev1 - dElev2
            Else
                Exit Function
            End If

            ' Both factors start at 1, so with no UNITS parameter the difference stays in raster
            ' units. Otherwise GetDatasetLinearUnitConv receives the raster dataset and the target
            ' unit. A non-empty sError after that call ends with code 1, and Finally appends its
            ' text to the message.
            dFactor = 1
            dLineToRasterFactor = 1
            sOutputUnit = pAdditionalParams.GetValueString("UNITS", "")
            pGeoDataset = pRasLayerElev
            'note that line unit is supposed to be same as raster unit for elev diff
            If sOutputUnit <> "" Then
                pElevDiffParams.GetDatasetLinearUnitConv(pGeoDataset, sOutputUnit, dLineToRasterFactor, dFactor, sError, "")
                If sError <> "" Then
                    nCode = 1
                    Exit Function
                End If
            End If
            dElevDiff = dElevDiff * dLineToRasterFactor * dFactor
            pApField.Value = dElevDiff

            ' Reached only when every step succeeded; the last line of the function then returns
            ' this 0.
            nCodeError = 0
        Catch ex As Exception

            ' An exception gives code 1. If no earlier step had set nCode, the exception text is
            ' reported; otherwise sError is reported. The global or local label appears only when
            ' there was no previous message.
            nCodeError = 1
            If bglobal = True Then
                sWatershedType = "global"
            Else
                sWatershedType = "local"
            End If
            If nCode = 0 Then
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the " & sWatershedType & " watershed: " & ex.Message & "."
                Else
                    sMsg = sMsg & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & "."
                End If
            Else
                If sMsg = "" Then
                    sMsg = "Error when computing parameter " & pApField.TagName & " for the " & sWatershedType & " watershed: " & sError & "."
                Else
                    sMsg = sMsg & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & sError & "."
                End If
            End If
        Finally
            ' Runs on every exit, including Exit Function. It copies a non-zero nCode into the
            ' result, appends sError, writes the message back to the collection, and releases the
            ' feature cursor's COM reference at once rather than leaving it for garbage
            ' collection.
            If nCode <> 0 Then
                ComputeElevDiff = nCode
            End If
            If sError <> "" Then
                sMsg = sMsg & vbCrLf & sError
            End If
            dSupportingData.SetValue(sMsg, "MSG")
            If Not pFeatCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If

        End Try
        ' Reached after normal completion or a caught exception, but not after Exit Function; it
        ' overrides any code set in Finally.
        ComputeElevDiff = nCodeError
    End Function

End Class
