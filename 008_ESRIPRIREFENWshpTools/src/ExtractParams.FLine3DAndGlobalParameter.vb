' Builds a 3D flow path by sampling DEM elevations under each vertex of a 2D polyline, then
' derives the 10% and 85% point elevations and slopes. It writes those values to the watershed
' feature and, when given, to a 3D line class and a 10/85 point class. Two aggregators fill one
' field of a new feature from a local feature plus a collection of other features.
' GetGlobalParameter computes a weighted average or a named statistic, and GetGlobalParameterRange
' stores the spread between configured bounds and two input fields. The aggregators return 0 on
' success and -1 on any failure.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Carto

Partial Public Class ExtractParams

    ''' <summary>
    ''' Returns a new Z-aware polyline whose vertices copy the X,Y of each non-empty vertex of
    ''' pFLPath, with Z set to the DEM value at that spot times zScale. Empty input vertices are
    ''' skipped, so the result can hold fewer vertices than the input. Errors are suppressed, so a
    ''' failed step leaves its value unset instead of stopping the loop.
    ''' </summary>
    Private Function GetFLine3DWk(ByRef pFLPath As IPolyline, ByRef pProgmgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr, ByRef pDEMLayer As IRasterLayer, Optional ByRef zScale As Double = -1) As ESRI.ArcGIS.Geometry.IPolyline
        On Error Resume Next
        Dim pRaster As IRaster = pDEMLayer.Raster
        Dim pRasterIDobj As IRasterIdentifyObj = Nothing
        Dim pRasterIDArr As ESRI.ArcGIS.esriSystem.IArray = Nothing
        Dim pRasterID As IIdentify = pDEMLayer

        Dim pCoord As ESRI.ArcGIS.Geometry.IPoint, pCoord2 As ESRI.ArcGIS.Geometry.IPoint = Nothing
        Dim pCollection As ESRI.ArcGIS.Geometry.IPointCollection, pCollection2 As ESRI.ArcGIS.Geometry.IPointCollection

        ' pPolylineZ, pCollection2 and pZAware all refer to the same new line. ZAware is switched
        ' on before any point is added so that the Z values are kept.
        Dim pPolylineZ As IPolyline = New Polyline
        pCollection2 = pPolylineZ
        Dim pZAware As IZAware = pCollection2
        Dim strValue As String
        Dim pFound As Boolean

        ' A negative zScale (the default -1) means "look it up from the raster". If
        ' GetDatasetZFactor finds no factor, 1 is used, so elevations are taken as they are.
        If (zScale < 0) Then
            pFound = GetDatasetZFactor(pRaster, zScale)
            If Not pFound Then
                zScale = 1
            End If
        End If

        pZAware.ZAware = True
        pCollection = pFLPath
        Dim iPnt As Integer
        Dim lPointCount As Integer = pCollection.PointCount

        ' s collects one debug line per vertex. It is shown only when bit 2 of ProgDebugLevel is
        ' set.
        s = ""
        For iPnt = 0 To lPointCount - 1
            pCoord = pCollection.Point(iPnt)
            If Not (pCoord.IsEmpty) Then
                pCoord2 = New ESRI.ArcGIS.Geometry.Point
                ' pZAware is reused here for the new point, so from now on it no longer refers to
                ' the polyline.
                pZAware = pCoord2
                pZAware.ZAware = True
                pCoord2.X = pCoord.X
                pCoord2.Y = pCoord.Y

                ' Identify on the raster layer returns an array of hits for the point. Only the
                ' first element is read, and its MapTip text holds the cell value.
                pRasterIDArr = pRasterID.Identify(pCoord)
                If Not (pRasterIDArr Is Nothing) Then
                    pRasterIDobj = pRasterIDArr.Element(0)
                    If Not (pRasterIDobj Is Nothing) Then
                        strValue = pRasterIDobj.MapTip
                        ' Non-numeric map tip text leaves Z unassigned on this vertex, although
                        ' the vertex is still added below.
                        If (IsNumeric(strValue)) Then
                            ' Example: a cell value of 152.4 with zScale 1 gives Z = 152.4. With
                            ' zScale 0.3048 it gives about 46.45.
                            pCoord2.Z = CDbl(strValue) * zScale
                        End If
                    End If
                End If

                pCollection2.AddPoint(pCoord2)
            End If
            s = s & vbCrLf & CStr(iPnt) & ". x,y,z=" & pCoord2.X & ", " & pCoord2.Y & ", " & pCoord2.Z & ", " & zScale
        Next iPnt
        If (ESRI.PRIREFEN.ApFramework.ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            pProgmgr.pUtils.ShowMsgBox(s, "ExtraParams.GetFLine3DWk", Nothing, 1)
        End If

        GetFLine3DWk = pPolylineZ

    End Function

    ''' <summary>
    ''' Builds the 3D path from pLFPath, samples it at ratios 1 - r10 and 1 - r85, and computes two
    ''' slopes. The full-length slope goes into the line feature. The 10–85 slope goes to the caller
    ''' through dSlp1085, into the watershed feature and into the line feature. Existing rows for
    ''' the same DRAINID can be removed first. The 3D line is returned.
    ''' </summary>
    Public Function GetFLine3D(ByRef pWshFeature As IFeature, ByRef pLFPath As IPolyline, ByRef pProgmgr As ESRI.PRIREFEN.ApFramework.ApProgworkMgr,
            ByRef pDEMLayer As IRasterLayer, ByRef pLFL3dFC As IFeatureClass, ByRef pLFL3dPntsFC As IFeatureClass, ByRef r10 As Double, ByRef r85 As Double,
            ByRef dSlp1085 As Double, Optional ByRef bRemoveExisting As Boolean = True, Optional ByRef zScale As Double = 1, Optional ByRef Unit2FT As Double = 1) As ESRI.ArcGIS.Geometry.IPolyline
        On Error Resume Next
        Dim pRaster As IRaster = pDEMLayer.Raster

        Dim pFromPoint As ESRI.ArcGIS.Geometry.IPoint, pToPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pMap As IMap = pProgmgr.pMap
        ' This is the full 2D length of the path. It is used below both for the full-length slope
        ' and to scale the 10–85 span.
        Dim longest10 As Double = pLFPath.Length
        Dim pColor As ESRI.ArcGIS.Display.IRgbColor

        Dim pPnt10 As ESRI.ArcGIS.Geometry.IPoint, pPnt85 As ESRI.ArcGIS.Geometry.IPoint
        pPnt10 = New ESRI.ArcGIS.Geometry.Point
        pPnt85 = New ESRI.ArcGIS.Geometry.Point
        ' With asRatio True, the distance is a fraction of the length measured from the
        ' from-point. For example, r10 = 0.1 on a 1000-unit path picks the point 900 units from
        ' the start.
        pLFPath.QueryPoint(esriSegmentExtension.esriNoExtension, 1 - r10, True, pPnt10)
        pLFPath.QueryPoint(esriSegmentExtension.esriNoExtension, 1 - r85, True, pPnt85)
        pFromPoint = pLFPath.FromPoint
        pToPoint = pLFPath.ToPoint

        ' Debug-only markers are drawn on the map: green for the 10 point, blue for the 85 point,
        ' black for the from-point and a reddish color for the to-point. One RgbColor object is
        ' reused by changing its channels between calls.
        If (ESRI.PRIREFEN.ApFramework.ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            pColor = New ESRI.ArcGIS.Display.RgbColor()
            pColor.Green = 255
            pProgmgr.pUtils.AddGraphicPoint(pPnt10, pMap, CShort(8), pColor, 0, "pnt", False, 0, False)
            pColor.Green = 0
            pColor.Blue = 255
            pProgmgr.pUtils.AddGraphicPoint(pPnt85, pMap, CShort(8), pColor, 0, "pnt", False, 0, False)

            pColor.Red = 0
            pColor.Green = 0
            pColor.Blue = 0
            pProgmgr.pUtils.AddGraphicPoint(pFromPoint, pMap, CShort(8), pColor, 0, "pnt", False, 0, False)

            pColor.Blue = 100
            pColor.Red = 255
            pColor.Green = 100
            pProgmgr.pUtils.AddGraphicPoint(pToPoint, pMap, CShort(8), pColor, 0, "pnt", False, 0, False)
        End If

        Dim pPolylineZ As ESRI.ArcGIS.Geometry.IPolyline
        pPolylineZ = GetFLine3DWk(pLFPath, pProgmgr, pDEMLayer, zScale)
        ' Fresh point objects are created so that the Z-aware results of QueryPoint on the 3D line
        ' don't reuse the 2D points drawn above.
        pPnt10 = New ESRI.ArcGIS.Geometry.Point
        pPnt85 = New ESRI.ArcGIS.Geometry.Point
        pFromPoint = New ESRI.ArcGIS.Geometry.Point
        pToPoint = New ESRI.ArcGIS.Geometry.Point
        pPolylineZ.QueryPoint(esriSegmentExtension.esriNoExtension, 1 - r10, True, pPnt10)
        pPolylineZ.QueryPoint(esriSegmentExtension.esriNoExtension, 1 - r85, True, pPnt85)
        pPolylineZ.QueryFromPoint(pFromPoint)
        pPolylineZ.QueryToPoint(pToPoint)

        ' Worked example: length 1000, r10 = 0.1 and r85 = 0.85 give a span of 1000 × 0.75 = 750.
        ' Z of 120 at the 10 point and 150 at the 85 point give a slope of 30 / 750 = 0.04.
        Dim dElevDiff As Double = pPnt85.Z - pPnt10.Z
        Dim longest1085 As Double = longest10 * System.Math.Abs(r10 - r85)
        Dim iField As Integer
        ' A zero span (r10 equal to r85) skips this step, so dSlp1085 keeps whatever value the
        ' caller passed in.
        If longest1085 <> 0 Then
            dSlp1085 = dElevDiff / longest1085
            s = "SLP1085"
            iField = pWshFeature.Fields.FindField(s)
            If iField > 0 Then pWshFeature.Value(iField) = dSlp1085
        End If

        ' This is the slope over the whole path, from the from-point down to the to-point. For
        ' example, Z 200 at the start and 150 at the end over length 1000 give 0.05.
        Dim dslp As Double = (pFromPoint.Z - pToPoint.Z) / longest10
        iField = pWshFeature.Fields.FindField("HYDROID")
        Dim lHydrId As Integer
        ' When HYDROID is absent, lHydrId stays 0, and the filter below then matches DRAINID=0.
        If iField >= 0 Then lHydrId = pWshFeature.Value(iField)
        Dim pQFilter As IQueryFilter = New QueryFilter()
        pQFilter.WhereClause = "DRAINID=" & lHydrId
        ' From here on, errors are no longer suppressed and reach the caller. The code above ran
        ' under Resume Next.
        On Error GoTo 0

        Dim iNameField As Integer
        Dim iElevField As Integer
        Dim pWshFL3dFeature As IFeature
        'Remove existing record when bRemoveExisting=True and the record exists
        If Not (pLFL3dFC Is Nothing) Then
            If bRemoveExisting Then
                ' Asks the utility object to remove rows that match the DRAINID filter before the
                ' new row is created. This way a rerun for the same drain does not add a second
                ' copy.
                Call pProgmgr.pUtils.Try2RemoveRecords(pLFL3dFC, pQFilter)
            End If
            pWshFL3dFeature = pLFL3dFC.CreateFeature
            iField = pLFL3dFC.Fields.FindField("DRAINID")
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = lHydrId

            ' ELEVDS takes the to-point Z and ELEVUP takes the from-point Z, matching the
            ' direction used for dslp.
            iField = pWshFL3dFeature.Fields.FindField("ELEVDS")
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = pToPoint.Z

            iField = pWshFL3dFeature.Fields.FindField("ELEVUP")
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = pFromPoint.Z

            iField = pWshFL3dFeature.Fields.FindField("SLP")
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = dslp

            iField = pWshFL3dFeature.Fields.FindField("SLPFM")
            ' The FM fields are the slope multiplied by 5280 (feet per mile). Unit2FT is not
            ' applied to them.
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = dslp * 5280

            iField = pWshFL3dFeature.Fields.FindField("ELEV10")
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = pPnt10.Z
            iField = pWshFL3dFeature.Fields.FindField("ELEV10FT")
            ' Unit2FT converts map units to feet for every FT field. LENGTHMI also divides by
            ' 5280. For example, a length of 2640 ft gives 0.5.
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = pPnt10.Z * Unit2FT

            iField = pWshFL3dFeature.Fields.FindField("ELEV85")
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = pPnt85.Z
            iField = pWshFL3dFeature.Fields.FindField("ELEV85FT")
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = pPnt85.Z * Unit2FT

            iField = pWshFL3dFeature.Fields.FindField("LONGESTFT")
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = longest10 * Unit2FT

            iField = pWshFL3dFeature.Fields.FindField("SLP1085")
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = dSlp1085

            iField = pWshFL3dFeature.Fields.FindField("SLP1085FM")
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = dSlp1085 * 5280

            iField = pWshFL3dFeature.Fields.FindField("LENGTHMI")
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = longest10 * Unit2FT / 5280

            ' The stored shape is the Z-aware line built by GetFLine3DWk, not the 2D input path.
            pWshFL3dFeature.Shape = pPolylineZ
            pWshFL3dFeature.Store()
        End If

        ' The point class gets exactly two rows per call, named 10PNT and 85PNT. Each row carries
        ' the drain id and its elevation, and field indexes are looked up once for both rows.
        If Not (pLFL3dPntsFC Is Nothing) Then
            If bRemoveExisting Then
                Call pProgmgr.pUtils.Try2RemoveRecords(pLFL3dPntsFC, pQFilter)
            End If
            iField = pLFL3dPntsFC.Fields.FindField("DRAINID")
            iNameField = pLFL3dPntsFC.Fields.FindField("NAME")
            iElevField = pLFL3dPntsFC.Fields.FindField("ELEV")

            pWshFL3dFeature = pLFL3dPntsFC.CreateFeature
            pWshFL3dFeature.Shape = pPnt10
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = lHydrId
            If iNameField >= 0 Then pWshFL3dFeature.Value(iNameField) = "10PNT"
            If iElevField >= 0 Then pWshFL3dFeature.Value(iElevField) = pPnt10.Z
            pWshFL3dFeature.Store()

            pWshFL3dFeature = pLFL3dPntsFC.CreateFeature
            pWshFL3dFeature.Shape = pPnt85
            If iField >= 0 Then pWshFL3dFeature.Value(iField) = lHydrId
            If iNameField >= 0 Then pWshFL3dFeature.Value(iNameField) = "85PNT"
            If iElevField >= 0 Then pWshFL3dFeature.Value(iElevField) = pPnt85.Z
            pWshFL3dFeature.Store()
        End If

        GetFLine3D = pPolylineZ
    End Function
    ''' <summary>
    ''' Combines sInputField from every feature in the collection with sOutputField of
    ''' pFeatureLocal, and stores the result in sOutputField of pFeatureNew. "WeightedAverage" uses
    ''' sWeightedField as weights, and the other operation names go through GetStatistics. Any null
    ''' value or missing field stops the function with -1. In the weighted branch sMsg describes the
    ''' cause, and lErrNumber records the last stage reached for the error message.
    ''' </summary>
    Public Function GetGlobalParameter(ByVal pFeaturedCollection As ESRI.PRIREFEN.ApFramework.dCollection, ByRef pFeatureLocal As IFeature, ByRef pFeatureNew As IFeature, ByRef sInputField As String, ByRef sOutputField As String, ByRef sWeightedField As String, ByRef sOperation As String, Optional ByRef bIgnoreNull As Boolean = False, Optional ByRef sMsg As String = "") As Integer
        Dim lErrNumber As Integer
        Dim lCount As Integer
        Dim iOperation As ApConfigWSHP.ApSummarizeOperation
        Dim i As Integer
        Dim pFeature As IFeature
        Dim iInput As Short
        Dim iOutput As Short
        Dim iWeight As Short
        Dim iRow As Integer
        Dim vOut As Double
        Dim vWeighted As Double
        Dim vTotal As Double
        Dim vTotals() As Object
        Dim iNull As Short

        Try
            lErrNumber = 0
            ' Unmatched names, including "WeightedAverage", leave iOperation at its default. The
            ' weighted branch below does not use it.
            Select Case sOperation
                Case "Sum"
                    iOperation = ApConfigWSHP.ApSummarizeOperation.ApSum
                Case "Average"
                    iOperation = ApConfigWSHP.ApSummarizeOperation.ApAverage
                Case "Minimum"
                    iOperation = ApConfigWSHP.ApSummarizeOperation.ApMin
                Case "Maximum"
                    iOperation = ApConfigWSHP.ApSummarizeOperation.ApMax
                Case "Count"
                    iOperation = ApConfigWSHP.ApSummarizeOperation.ApCount
                Case "Median"
                    iOperation = ApConfigWSHP.ApSummarizeOperation.ApMedian
                Case "Mode"
                    iOperation = ApConfigWSHP.ApSummarizeOperation.ApMode
                Case "StandardDeviation"
                    iOperation = ApConfigWSHP.ApSummarizeOperation.ApStandardDeviation
            End Select

            lCount = pFeaturedCollection.Count
            iNull = 0
            Dim iNTFeature As Integer = 0
            Dim iNonNullInputs As Integer = 0

            lErrNumber = 10
            ' The weighted average starts from the local feature's output value times its weight,
            ' then adds value × weight and weight for each feature. Example: local 2 with weight
            ' 10, plus one feature 4 with weight 30, gives (20 + 120) / 40 = 3.5.
            If Trim(UCase(sOperation)) = "WEIGHTEDAVERAGE" Then
                iOutput = pFeatureLocal.Class.FindField(sOutputField)
                iWeight = pFeatureLocal.Class.FindField(sWeightedField)
                If iOutput <> -1 And iWeight <> -1 Then
                    If Not IsDBNull(pFeatureLocal.Value(iOutput)) Then
                        If Not IsDBNull(pFeatureLocal.Value(iWeight)) Then
                            vTotal = pFeatureLocal.Value(iOutput) * pFeatureLocal.Value(iWeight)
                            vWeighted = pFeatureLocal.Value(iWeight)
                        Else
                            iNull = 1
                            sMsg = "Null value found in weighted field " & sWeightedField & " for local watershed with OID= " & pFeatureLocal.OID & "."
                            GetGlobalParameter = -1
                            Exit Function
                        End If
                    Else
                        iNull = 1
                        sMsg = "Null value found in input field " & sOutputField & " for local watershed with OID= " & pFeatureLocal.OID & "."
                        GetGlobalParameter = -1
                        Exit Function
                    End If
                Else
                    iNull = 1
                    sMsg = "Field " & sOutputField & " (field index = " & iOutput & ") or field " & sWeightedField & " (field index = " & iWeight & ") not found in watershed feature class."
                    GetGlobalParameter = -1
                    Exit Function
                End If

                lErrNumber = 20
                ' The collection is read with 1-based indexes from 1 to Count. A Nothing entry
                ' skips the field lookup, and the indexes found for the previous feature are then
                ' used.
                For i = 1 To lCount
                    'Get feature from other featureclass
                    pFeature = pFeaturedCollection.GetValue(i)
                    If Not (pFeature Is Nothing) Then
                        iInput = pFeature.Class.FindField(sInputField)
                        iWeight = pFeature.Class.FindField(sWeightedField)
                    End If
                    If iInput <> -1 And iWeight <> -1 Then
                        If Not IsDBNull(pFeature.Value(iInput)) Then
                            If Not IsDBNull(pFeature.Value(iWeight)) Then
                                vTotal = vTotal + pFeature.Value(iInput) * pFeature.Value(iWeight)
                                vWeighted = vWeighted + pFeature.Value(iWeight)
                            Else
                                sMsg = "Weight field " & sWeightedField & " is null in hucpoly feature with OID=" & pFeature.OID & "."
                                iNull = 1
                                GetGlobalParameter = -1
                                Exit Function
                            End If
                        Else
                            iNull = 1
                            sMsg = "Input field " & sInputField & " is null in hucpoly feature with OID=" & pFeature.OID & "."
                            GetGlobalParameter = -1
                            Exit Function
                        End If
                    Else
                        iNull = 1
                        sMsg = "Field " & sInputField & " (field index = " & iInput & ") or field " & sWeightedField & " (field index = " & iWeight & ") not found in cataloging unit polygon feature class."
                        GetGlobalParameter = -1
                        Exit Function
                    End If
                Next i

                ' A total weight of zero returns -1 without setting sMsg.
                If vWeighted <> 0 Then
                    vOut = vTotal / vWeighted
                Else
                    iNull = 1
                    GetGlobalParameter = -1
                    Exit Function
                End If

                lErrNumber = 30

            Else
                ' vTotals is 1-based, and slot 0 is never filled. Slot 1 holds the local feature's
                ' output value, and each collection feature's input value is appended after it.
                ' iNTFeature counts the filled slots.
                iOutput = pFeatureLocal.Class.FindField(sOutputField)
                If iOutput <> -1 Then
                    If Not IsDBNull(pFeatureLocal.Value(iOutput)) Then
                        ReDim Preserve vTotals(1)
                        vTotals(1) = pFeatureLocal.Value(iOutput)
                    Else
                        iNull = 1
                        GetGlobalParameter = -1
                        Exit Function
                    End If
                Else
                    iNull = 1
                    GetGlobalParameter = -1
                    Exit Function
                End If

                iRow = 0
                iNTFeature = 1

                lErrNumber = 40
                ' Example: local value 5 and features with 3 and 7 give vTotals(1..3) = 5, 3, 7
                ' and a count of 3, so "Maximum" yields 7.
                For i = 1 To lCount
                    'Get feature from other featureclass
                    pFeature = pFeaturedCollection.GetValue(i)
                    If Not (pFeature Is Nothing) Then
                        iInput = pFeature.Class.FindField(sInputField)
                    End If
                    If iInput >= 0 Then
                        If Not IsDBNull(pFeature.Value(iInput)) Then
                            iNTFeature = iNTFeature + 1
                            ReDim Preserve vTotals(iNTFeature)
                            vTotals(iNTFeature) = pFeature.Value(iInput)
                        Else
                            iNull = 1
                            GetGlobalParameter = -1
                            Exit Function
                        End If
                    Else
                        iNull = 1
                        GetGlobalParameter = -1

                        Exit Function
                    End If
                Next i

                vOut = ApConfigWSHP.GetStatistics(vTotals, iNTFeature, iOperation)

            End If

            lErrNumber = 50
            ' The result is written and stored on pFeatureNew only after every input has passed
            ' the null and field checks above.
            iOutput = pFeatureNew.Class.FindField(sOutputField)
            If iOutput <> -1 Then
                pFeatureNew.Value(iOutput) = vOut
                pFeatureNew.Store()
            Else
                iNull = 1
                GetGlobalParameter = -1
                Exit Function
            End If

            lErrNumber = 60
            GetGlobalParameter = 0

        Catch ex As Exception
            ' iNull marks a failure already flagged by the checks above. Only unexpected
            ' exceptions put the error text and the stage number into sMsg.
            If iNull = 0 Then
                GetGlobalParameter = -1 * Err.Number
                sMsg = Err.Description & " Linenumber = " & lErrNumber
            End If
            GetGlobalParameter = -1
        End Try
    End Function

    ''' <summary>
    ''' Stores, in sOutputField of pFeatureNew, the spread (maximum minus minimum) across two input
    ''' fields of every collection feature together with configured bounds. The bounds are MINVALUE
    ''' and MAXVALUE, read from the additional parameters of the ApField tagged sOutputField. A
    ''' missing bound, a missing field or any null input value returns -1. Success returns 0.
    ''' </summary>
    Public Function GetGlobalParameterRange(ByVal pFeaturedCollection As ESRI.PRIREFEN.ApFramework.dCollection, ByRef pFeatureNew As IFeature, ByRef cApFields As ESRI.PRIREFEN.ApFramework.ApFields, ByRef sInputField1 As String, ByRef sInputField2 As String, ByRef sOutputField As String, Optional ByRef bIgnoreNull As Boolean = False) As Integer
        Dim lErrNumber As Integer
        Dim iInput1 As Short
        Dim iInput2 As Short
        Dim iOutput As Short
        Dim i As Integer
        Dim iRow As Integer
        Dim pFeature As IFeature
        Dim minValue As Double
        Dim maxValue As Double
        Dim vOut As Double
        Dim vTotals() As Object
        Dim iNull As Short

        Try
            lErrNumber = 0
            Dim pApField As ESRI.PRIREFEN.ApFramework.ApField = cApFields.GetApFieldByTagName(sOutputField)
            ' The field's additional parameters are parsed as name=value pairs separated by
            ' semicolons, then looked up by key.
            Dim pCol As ESRI.PRIREFEN.ApFramework.dCollection = pApField.GetAdditionalParams("", ";", "=", False)

            lErrNumber = 10
            Dim lCount As Integer = pFeaturedCollection.Count
            If pCol.GetValue("MINVALUE") <> "" Then
                minValue = CDbl(pCol.GetValue("MINVALUE"))
                ' The array layout is: slot 1 holds MINVALUE; slots 2 to Count+1 hold input1 per
                ' feature; slot Count+2 holds MAXVALUE; slots Count+3 to 2·Count+2 hold input2 per
                ' feature.
                ReDim Preserve vTotals(1)
                vTotals(1) = minValue
            Else
                iNull = 1
                GetGlobalParameterRange = -1
                Exit Function
            End If
            If pCol.GetValue("MAXVALUE") <> "" Then
                maxValue = CDbl(pCol.GetValue("MAXVALUE"))
                ReDim Preserve vTotals(lCount + 2)
                vTotals(lCount + 2) = maxValue
            Else
                iNull = 1
                GetGlobalParameterRange = -1
                Exit Function
            End If
            iNull = 0
            iRow = 0

            lErrNumber = 20
            ' iRow starts at 1 because slot 1 is taken by MINVALUE, so the first feature's input1
            ' goes to slot 2.
            iRow = 1
            For i = 1 To lCount
                pFeature = pFeaturedCollection.GetValue(i)
                If Not (pFeature Is Nothing) Then
                    iInput1 = pFeature.Class.FindField(sInputField1)
                    iInput2 = pFeature.Class.FindField(sInputField2)
                End If
                If iInput1 >= 0 And iInput2 >= 0 Then
                    If Not IsDBNull(pFeature.Value(iInput1)) And Not IsDBNull(pFeature.Value(iInput2)) Then
                        iRow = iRow + 1
                        ' Example with Count = 2: the first feature puts a1 in slot 2 and b1 in
                        ' slot 5, and the second puts a2 in slot 3 and b2 in slot 6. The array
                        ' becomes min, a1, a2, max, b1, b2.
                        ReDim Preserve vTotals(lCount + 1 + iRow)
                        vTotals(iRow) = pFeature.Value(iInput1)
                        vTotals(lCount + iRow + 1) = pFeature.Value(iInput2)
                    Else
                        iNull = 1
                        GetGlobalParameterRange = -1
                        Exit Function
                    End If
                Else
                    iNull = 1
                    GetGlobalParameterRange = -1
                    Exit Function
                End If
            Next i

            lErrNumber = 30
            ' After all features, iRow = Count + 1, so 2·iRow equals the 2·Count + 2 filled slots.
            ' An empty collection gives 2 (just the two bounds), so the output is then MAXVALUE −
            ' MINVALUE.
            vOut = ApConfigWSHP.GetStatistics(vTotals, 2 * iRow, ApConfigWSHP.ApSummarizeOperation.ApMin)
            vOut = ApConfigWSHP.GetStatistics(vTotals, 2 * iRow, ApConfigWSHP.ApSummarizeOperation.ApMax) - vOut
            iOutput = pFeatureNew.Class.FindField(sOutputField)
            If iOutput <> -1 Then
                pFeatureNew.Value(iOutput) = vOut
                pFeatureNew.Store()
            Else
                iNull = 1
                GetGlobalParameterRange = -1
                Exit Function
            End If

            lErrNumber = 40
            GetGlobalParameterRange = 0

        Catch ex As Exception
            ' iNull marks a failure already flagged by the checks. The function's final result on
            ' any exception is -1.
            If iNull = 0 Then
                GetGlobalParameterRange = -1 * Err.Number
            End If
            GetGlobalParameterRange = -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the application path held by ApConfig.
    ''' </summary>
    Public Function GetAppPath() As String
        GetAppPath = ApConfig.AppPath
    End Function
End Class
