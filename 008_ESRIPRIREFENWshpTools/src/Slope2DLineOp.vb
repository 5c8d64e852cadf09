' Computes a slope parameter for a watershed by sampling a raster at two points along the drainage
' line linked to the watershed feature. Evaluate (local feature) and GetGlobalParameter (global
' feature) pick the feature from the supporting data and both delegate to ComputeSlope.
' ComputeSlope reads the DOWNSTREAMPOINT, UPSTREAMPOINT and UNITS parameters and checks the
' field's layers. It finds the line whose DrainID equals the feature's HYDROID, samples the raster
' at the two ratios from the outlet, and stores the value difference divided by the distance
' between the points. Messages build up in the MSG entry of the supporting data, and each call
' returns 0 on success and 1 on failure.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
<ComClass(Slope2DLineOp.ClassId, Slope2DLineOp.InterfaceId, Slope2DLineOp.EventsId), ProgId("ESRI.PRIREFEN.WSHPTools.Slope2DLineOp")> _
Public Class Slope2DLineOp
    Implements IWSHParamOp
    ''' <summary>
    ''' Set on each ComputeSlope call from the PROGMGR entry of the supporting data, so it holds the
    ''' manager from the most recent call.
    ''' </summary>
    Dim pApProgmgr As ApProgworkMgr
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "d2d94258-d571-44ca-ab09-919108d26cf9"
    Public Const InterfaceId As String = "90d7c521-53a8-4d72-ae72-ed0e9d530e96"
    Public Const EventsId As String = "e8f4dfb7-747d-4c15-ab0a-18ec8116a44a"
#End Region

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Only pApField and dSupportingData are read here. dSupportingData must not be Nothing,
    ''' because the lookup on it then throws and the method returns 1.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApFramework.ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As ApFramework.dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Try
            Evaluate = 0
            Dim pFeature As IFeature
            Dim bGlobal As Boolean = False
            ' The local feature supplies the HYDROID that selects the line. With bGlobal False, a
            ' missing line is reported as an error only when this feature is the MFEATURE itself.
            pFeature = CType(dSupportingData.GetValue("LOCALFEATURE"), IFeature)

            Evaluate = ComputeSlope(pApField, pFeature, dSupportingData, bGlobal)

        Catch ex As Exception
            Evaluate = 1

        End Try
    End Function

    ''' <summary>
    ''' Same computation as Evaluate, but it uses the MFEATURE entry and passes bGlobal True, so a
    ''' missing line is always an error and the error text says "global".
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApFramework.ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As ApFramework.dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter
        Try
            GetGlobalParameter = 0

            Dim pFeature As IFeature
            Dim bGlobal As Boolean = True
            pFeature = CType(dSupportingData.GetValue("MFEATURE"), IFeature)

            GetGlobalParameter = ComputeSlope(pApField, pFeature, dSupportingData, bGlobal)

        Catch ex As Exception
            GetGlobalParameter = 1

        End Try
    End Function
    ''' <summary>
    ''' Returns 1 when a check fails or an exception is caught. The exits go through CleanUp, so
    ''' the Finally block always writes MSG back and releases the cursor.
    ''' </summary>
    Private Function ComputeSlope(ByRef pApField As ApFramework.ApField, ByRef pMFeature As IFeature, ByRef dSupportingData As Object, Optional ByRef bglobal As Boolean = False) As Short
        Dim pApLayers As ApFramework.ApLayers
        Dim bNoError As Short
        Dim sMSG As String
        Dim argsMSG As String
        Dim argsErrMsg As Short
        Dim StackMsg As String
        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Try
            pApLayers = pApField.ApLayers
            bNoError = 0
            argsErrMsg = 0
            ' Earlier messages are read first so that new text is appended to them, not written
            ' over them, when MSG is written back in Finally.
            sMSG = CStr(dSupportingData.GetValueString("MSG"))
            '1. Get additional parameters
            Dim params As ApFramework.dCollection = pApField.GetAdditionalParams("", ";", "=", False)
            Dim dUpPoint, dDownPoint As Double
            Dim sDPoint As String
            ' Parsing first uses the current culture, then retries after
            ' ParseNumberWithRegionalSettingsDelimiter. If both fail, including when the key is
            ' absent, the ratio falls back to 0, which is the outlet.
            sDPoint = CStr(params.GetValueString("DOWNSTREAMPOINT", ""))
            If Not Double.TryParse(sDPoint, dDownPoint) Then
                sDPoint = ApConfigWSHP.ParseNumberWithRegionalSettingsDelimiter(sDPoint)
                If Not Double.TryParse(sDPoint, dDownPoint) Then
                    dDownPoint = 0
                End If
            End If
            ' Ratios are fractions of total line length measured from the outlet, so only values
            ' from 0 to 1 inclusive are accepted.
            If dDownPoint < 0 Or dDownPoint > 1 Then
                argsErrMsg = 1
                sMSG = sMSG & vbCrLf & "DOWNSTREAMPOINT is defined as ratio of total line length from the outlet and should be defined a value between 0 and 1."
                GoTo CleanUp
            End If
            ' Same parsing as above, but the fallback is 1, the far end of the line from the
            ' outlet.
            sDPoint = CStr(params.GetValueString("UPSTREAMPOINT", ""))
            If Not Double.TryParse(sDPoint, dUpPoint) Then
                sDPoint = ApConfigWSHP.ParseNumberWithRegionalSettingsDelimiter(sDPoint)
                If Not Double.TryParse(sDPoint, dUpPoint) Then
                    dUpPoint = 1
                End If
            End If
            If dUpPoint < 0 Or dUpPoint > 1 Then
                argsErrMsg = 1
                sMSG = sMSG & vbCrLf & "UPSTREAMPOINT is defined as ratio of total line length from the outlet and should be defined a value between 0 and 1."
                GoTo CleanUp
            End If

            '2. Check the input layers
            If pApLayers Is Nothing Then
                argsErrMsg = 1
                sMSG = sMSG & vbCrLf & "Length cannot be computed. Inputs Line Layer not defined in the XML."
                GoTo CleanUp
            End If
            pApProgmgr = dSupportingData.GetValue("PROGMGR")
            Dim pUtils As ApplicationUtilities = pApProgmgr.pUtils
            ' Accepts exactly two layers, or three when one of them has the tag RelatedParams. Any
            ' other count stops the computation with an error.
            If pApField.ApLayers.Count <> 2 AndAlso Not (pApField.ApLayers.Count = 3 And Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing) Then
                argsErrMsg = 1
                sMSG = sMSG & vbCrLf & "2 input layers are needed to extract the raster value at 2 points along the line."
                GoTo CleanUp
            End If

            ' See if raster and line layers are both present
            Dim sKey As String = ""
            Dim sRasterName As String = ""
            Dim sFName As String = ""
            ' RelatedParams is skipped. If several feature or raster layers are present, the last
            ' one of each type seen in Values is the one used.
            For Each cLayer In pApField.ApLayers.Values
                sKey = cLayer.TagName
                If Trim(UCase(sKey)) <> Trim(UCase("RelatedParams")) Then
                    If cLayer.LayerType = ApFramework.ApLayer.ApLayerType.FeatureLayer Then
                        sFName = sKey
                    ElseIf cLayer.LayerType = ApFramework.ApLayer.ApLayerType.RasterLayer Then
                        sRasterName = sKey
                    End If
                End If
            Next
            If sRasterName = "" Or sFName = "" Then
                argsErrMsg = 1
                sMSG = sMSG & vbCrLf & "2 input layers are needed to extract the raster value at 2 points along the line."
                GoTo CleanUp
            End If
            ' This lookup uses the raster tag, so pApLayerLine holds the raster layer that is
            ' sampled later.
            Dim pApLayerLine As ApLayer = pApLayers.GetApLayerByTagName(sRasterName)
            If pApLayerLine Is Nothing Then
                argsErrMsg = 1
                sMSG = sMSG & vbCrLf & "Point extraction cannot be performed. Raster to extract is not defined in the XML."
                GoTo CleanUp
            Else
                Dim pRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer
                pRasterLayer = pApLayerLine.pLayer
                Dim pApLayerPoint As ApLayer = pApLayers.GetApLayerByTagName(sFName)
                If pApLayerPoint Is Nothing Then
                    argsErrMsg = 1
                    sMSG = sMSG & vbCrLf & pApField.Name & " cannot be computed. Input LineLayer" & sFName & " is not defined in the XML."
                    GoTo CleanUp
                End If
                Dim pFeatClass As IFeatureClass = CType(pApLayerPoint.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass
                ' Refreshes the field indexes of the line layer against its feature class before
                ' the query runs.
                pApLayerPoint.Fields.UpdateFieldsIndex(pFeatClass)
                Dim m As Integer
                Dim mHValue As Object
                m = pMFeature.Class.FindField("HYDROID")
                mHValue = pMFeature.Value(m)
                ' Get the line feature related to the computed feature
                Dim pQueryFilter As IQueryFilter = New QueryFilterClass()
                ' The HYDROID value is concatenated without quotes, so the clause expects a
                ' numeric DrainID.
                pQueryFilter.WhereClause = "DrainID = " & mHValue & ""
                ' Only the first feature the cursor returns is used. The cursor is released in
                ' Finally.
                pFeatureCursor = pFeatClass.Search(pQueryFilter, False)
                Dim pFeature As IFeature
                pFeature = pFeatureCursor.NextFeature
                ' No line was found. For a local feature that is not the MFEATURE, the field gets
                ' -9999 and 0 is returned without a message. The Return still passes through
                ' Finally, so MSG is written and the cursor is released.
                If pFeature Is Nothing Then
                    If Not bglobal Then
                        Dim pFeatureMsheds As IFeature = dSupportingData.GetValue("MFEATURE")
                        If Not pMFeature.OID = pFeatureMsheds.OID Then
                            pApField.Value = -9999
                            Return bNoError
                        End If
                        argsErrMsg = 1
                        sMSG = sMSG & vbCrLf & pApField.Name & " cannot be computed. There is no feature in " & pFeatClass.AliasName & " with DrainID= " & mHValue & "."
                    Else
                        argsErrMsg = 1
                        sMSG = sMSG & vbCrLf & pApField.Name & " cannot be computed. There is no feature in " & pFeatClass.AliasName & " with DrainID= " & mHValue & "."
                    End If
                    GoTo CleanUp
                Else
                    Dim dDist As Double
                    dDist = 0
                    ' ShapeCopy gives a copy of the line, so projecting it leaves the stored
                    ' feature geometry unchanged.
                    Dim pCurve As ICurve = pFeature.ShapeCopy
                    'project curve 
                    Dim pSpatRef As ISpatialReference2 = dSupportingData.Getvalue("LOCALPROJECTION")
                    Dim EmbeddedGeoTransformations As String = dSupportingData.GetValueString("GeoTransformationArea")
                    ' Projection into LOCALPROJECTION happens only when both the line and the
                    ' target have spatial references. Otherwise the line keeps its own units,
                    ' which are the units of Length below.
                    If Not pCurve.SpatialReference Is Nothing AndAlso Not pSpatRef Is Nothing Then
                        pCurve = GeometryHelper.projectGeo(pCurve, pSpatRef, EmbeddedGeoTransformations, "")
                    End If

                    ' Query points along the line that are located at a given ratio from the outlet
                    Dim sVal1 As String = ""
                    Dim sVal2 As String = ""
                    If Not pCurve Is Nothing Then
                        If Not pCurve.IsEmpty Then
                            Dim pAPoint As IPoint = New Point()
                            ' QueryPoint with asRatio True measures from the start of the curve,
                            ' so 1 - ratio turns "from the outlet" into "from the start". This
                            ' treats the end point of the line as the outlet. Example:
                            ' UPSTREAMPOINT 0.85 is queried at 0.15, and DOWNSTREAMPOINT 0.1 is
                            ' queried at 0.9.
                            pCurve.QueryPoint(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, 1 - dUpPoint, True, pAPoint)
                            Dim pPoint As IPoint = New Point()
                            pCurve.QueryPoint(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, 1 - dDownPoint, True, pPoint)
                            ' then identify the value at those locations
                            Dim pIdentify As ESRI.ArcGIS.Carto.IIdentify = CType(pRasterLayer, ESRI.ArcGIS.Carto.IIdentify)
                            ' Identify on the raster layer returns an array whose first element
                            ' carries the cell value as MapTip text. The literal "NoData" marks a
                            ' cell without data.
                            Dim pArray As ESRI.ArcGIS.esriSystem.IArray = pIdentify.Identify(pAPoint)
                            If Not pArray Is Nothing Then
                                Dim pRasterIdentifyObj As ESRI.ArcGIS.Carto.IRasterIdentifyObj = pArray.Element(0)
                                If pRasterIdentifyObj.MapTip <> "NoData" Then
                                    sVal1 = pRasterIdentifyObj.MapTip
                                Else
                                    argsErrMsg = 1
                                    sMSG = sMSG & vbCrLf & "Nodata under point along line with DrainID " & mHValue & "."
                                    GoTo CleanUp
                                End If
                            Else
                                argsErrMsg = 1
                                sMSG = sMSG & " No raster found under point for line with DrainID " & mHValue & "."
                                GoTo CleanUp
                            End If
                            pArray = pIdentify.Identify(pPoint)
                            If Not pArray Is Nothing Then
                                Dim pRasterIdentifyObj1 As ESRI.ArcGIS.Carto.IRasterIdentifyObj = pArray.Element(0)
                                If pRasterIdentifyObj1.MapTip <> "NoData" Then
                                    sVal2 = pRasterIdentifyObj1.MapTip
                                Else
                                    argsErrMsg = 1
                                    sMSG = sMSG & vbCrLf & "Nodata under point along line with DrainID " & mHValue & "."
                                    GoTo CleanUp
                                End If
                            Else
                                argsErrMsg = 1
                                sMSG = sMSG & " No raster found under point for line with DrainID " & mHValue & "."
                                GoTo CleanUp
                            End If

                        End If
                    End If
                    Dim sUnits As String
                    Dim dVal2, dDiff As Double
                    ' If the curve was empty, both strings stay "" and the method jumps to CleanUp
                    ' with no error flag. It then returns 0 and leaves the field value unchanged.
                    If IsNumeric(sVal1) And IsNumeric(sVal2) Then
                        Dim dVal1 As Double
                        dVal1 = CDbl(sVal1)
                        dVal2 = CDbl(sVal2)
                        dDiff = dVal1 - dVal2
                        dDist = pCurve.Length * (dUpPoint - dDownPoint)

                    Else
                        GoTo CleanUp
                    End If

                    ' Get the unit conversion factors
                    Dim pExtractParams As New ExtractParams
                    Dim fConvUStoPro As Double = 1
                    Dim fConvPretoUS As Double = 1
                    sUnits = CStr(params.GetValueString("UNITS", ""))
                    Dim pGeoDataset As IGeoDataset = pRasterLayer
                    ' Without UNITS, both factors stay 1, so the result is raster units per line
                    ' unit. With UNITS, the two ExtractParams calls may replace the factors, and
                    ' any text they return in StackMsg is kept.
                    If sUnits <> "" Then
                        pExtractParams.GetDatasetLinearUnitConv(pGeoDataset, "FT", fConvPretoUS, fConvUStoPro, StackMsg, "")
                        pExtractParams.GetUnitConv(sUnits, fConvPretoUS, StackMsg)
                    End If
                    ' The value is written only for a positive distance. If UPSTREAMPOINT is equal
                    ' to or below DOWNSTREAMPOINT, the field is left unchanged and 0 is still
                    ' returned. Example: cell values 120 and 90 over 1500 give 30 / 1500 = 0.02,
                    ' times the factors.
                    If dDist > 0 Then
                        dDiff = dDiff / dDist * fConvPretoUS * fConvUStoPro
                        pApField.Value = dDiff
                    End If
                End If
            End If
            bNoError = 0
            GoTo CleanUp
        Catch ex As Exception
            ' The location word and the choice of ex.Message or argsMSG depend on whether a check
            ' had already set argsErrMsg. The new text is appended to earlier messages when there
            ' are any.
            bNoError = 1
            Dim LocationErr As String
            If bglobal Then
                LocationErr = "global"
            Else
                LocationErr = "local"
            End If
            If argsErrMsg = 0 Then
                If sMSG = "" Then
                    sMSG = "Error when computing parameter " & pApField.TagName & " for the " & LocationErr & " watershed: " & ex.Message & "."
                Else
                    sMSG = sMSG & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & "."
                End If
            Else
                If sMSG = "" Then
                    sMSG = "Error when computing parameter " & pApField.TagName & " for the " & LocationErr & " watershed: " & argsMSG & "."
                Else
                    sMSG = sMSG & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & argsMSG & "."
                End If
            End If
            GoTo CleanUp
        Finally
            ' Runs on every exit, including the early Return and each GoTo out of the Try, so the
            ' accumulated messages always reach MSG.
            dSupportingData.SetValue(sMSG, "MSG")
            If StackMsg <> "" Then
                sMSG = sMSG & vbCrLf & StackMsg
            End If
            ' Releases the COM cursor at once rather than waiting for garbage collection,
            ' whichever path left the Try.
            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try
CleanUp:
        ' A failed check sets argsErrMsg but not bNoError, so it is turned into a return value of
        ' 1 here.
        If argsErrMsg <> 0 Then bNoError = 1
        Return bNoError
    End Function

End Class
