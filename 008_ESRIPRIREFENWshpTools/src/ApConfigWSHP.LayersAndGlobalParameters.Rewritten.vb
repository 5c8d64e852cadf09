Imports ESRI.ArcGIS.Carto, ESRI.ArcGIS.Geodatabase, ESRI.ArcGIS.Geometry, ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfigWSHP
    Inherits ApConfig

    ''' <summary>
    ''' add a field to a feature class
    ''' </summary>
    ''' <param name="pFeatureCls"></param>
    ''' <param name="sFieldName"></param>
    ''' <param name="isN"></param>
    ''' <param name="fieldType"></param>
    ''' <param name="fieldLength"></param>
    ''' <param name="fieldPrecision"></param>
    ''' <param name="fieldScale"></param>
    ''' <remarks></remarks>
    Public Shared Sub AddField(ByRef pFeatureCls As IFeatureClass, ByRef sFieldName As String, _
                                         ByRef isN As Boolean, ByRef fieldType As esriFieldType, ByRef fieldLength As Short, _
                                         Optional ByRef fieldPrecision As Short = 0, Optional ByRef fieldScale As Short = 0)
        On Error GoTo ErrHandler

        Dim pField As IField
        Dim pFieldEdit As IFieldEdit
        pFieldEdit = New Field
        With pFieldEdit
            .Name_2 = sFieldName
            .IsNullable_2 = isN
            .Type_2 = fieldType
            .Length_2 = fieldLength
            ' A precision or scale of zero is never set, so the field keeps its default.
            If fieldPrecision > 0 Then
                .Precision_2 = fieldPrecision
            End If
            If fieldScale > 0 Then
                .Scale_2 = fieldScale
            End If
        End With
        pField = pFieldEdit
        pFeatureCls.AddField(pField)
        Exit Sub
ErrHandler:
        ' The error is shown and swallowed, so callers cannot tell that the field was not added.
        MsgBox("dbUtil.AddField: " & Err.Description)
        Exit Sub

    End Sub

    ''' <summary>
    ''' Gets a layer from the specified display. The name of the 
    ''' layer to look for is supplied by the caller using the pLyrName 
    ''' argument. The layer name may be hierarchical, with adjacent 
    ''' segments in the hierarchy separated by a colon ":", if the given 
    ''' name refers to a layer in a group layer. The layer name can 
    ''' have two parts both of which need to match, only if the group 
    ''' layer directly below the TOC. In this case the first name is 
    ''' the name of the parent layer and the second is the name of the 
    ''' layer in this layer.
    ''' </summary>
    ''' <param name="pMap"></param>
    ''' <param name="sLayerName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReturnLayer(ByRef pMap As IMap, ByRef sLayerName As String) As ILayer
        On Error GoTo ErrHandler

        Dim pLayerCls, pTmpLayer As ILayer
        Dim i, j As Short
        Dim pCpLyr As ICompositeLayer
        Dim pArrStr() As String

        Dim lLStrings As Short
        'must be "parent layer name" + ":" + "child layer name"
        lLStrings = ApConfigBasic.StringParser(sLayerName, ":", pArrStr)
        ' A single name matches a top-level layer first, and that returns at once. A match among
        ' children of top-level group layers is kept and the search goes on, so a later group's
        ' match replaces an earlier one.
        If lLStrings = 1 Then
            For j = 0 To pMap.LayerCount - 1
                If TypeOf pMap.Layer(j) Is IGroupLayer Then
                    Dim pGroupLayer As IGroupLayer
                    pGroupLayer = pMap.Layer(j)
                    ' All name comparisons ignore case.
                    If UCase(pGroupLayer.Name) = UCase(pArrStr(0)) Then
                        Return pGroupLayer
                    End If

                    pCpLyr = pGroupLayer
                    For i = 0 To pCpLyr.Count - 1
                        If UCase(pCpLyr.Layer(i).Name) = UCase(pArrStr(0)) Then
                            pTmpLayer = pCpLyr.Layer(i)
                            pLayerCls = pTmpLayer
                            Exit For
                        End If
                    Next i
                End If

                If TypeOf pMap.Layer(j) Is ILayer Then
                    pTmpLayer = pMap.Layer(j)
                    If UCase(pTmpLayer.Name) = UCase(pArrStr(0)) Then
                        Return pTmpLayer 'after return, the loop will exit
                    End If
                End If
            Next j
        Else
            ' With a two-part name only top-level group layers and their direct children are
            ' searched; segments after the second are ignored.
            For j = 0 To pMap.LayerCount - 1
                If TypeOf pMap.Layer(j) Is IGroupLayer Then
                    Dim pGroupLayer As IGroupLayer
                    pGroupLayer = pMap.Layer(j)
                    If UCase(pGroupLayer.Name) = UCase(pArrStr(0)) Then
                        pCpLyr = pGroupLayer
                        For i = 0 To pCpLyr.Count - 1
                            If UCase(pCpLyr.Layer(i).Name) = UCase(pArrStr(1)) Then
                                pTmpLayer = pCpLyr.Layer(i)
                                pLayerCls = pTmpLayer
                                Exit For
                            End If
                        Next i
                    End If
                End If
            Next j
        End If
        ' Nothing is returned when no layer matches.
        Return pLayerCls

ErrHandler:
        pLayerCls = Nothing
        MsgBox(Err.Description)
        Return pLayerCls
    End Function

    Public Shared Function ReturnLayerByFeatureClassAliasName(ByRef pMap As IMap, _
                                                                        ByRef sFeatureClassAliasName As String) As IFeatureLayer
        On Error GoTo ErrHandler

        Dim i, j As Short
        Dim pLayerCls As IFeatureLayer
        Dim pCLayers As ICompositeLayer
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureLayer As IFeatureLayer

        ' A top-level feature layer returns at once. A match inside a group is kept while the
        ' search goes on, and only one level of nesting is searched.
        For i = 0 To pMap.LayerCount - 1
            If TypeOf pMap.Layer(i) Is IGroupLayer Then
                Dim pGroupLayer As IGroupLayer
                pGroupLayer = pMap.Layer(i)
                pCLayers = pGroupLayer
                For j = 0 To pCLayers.Count - 1
                    If TypeOf pCLayers.Layer(j) Is IFeatureLayer Then
                        pFeatureLayer = pCLayers.Layer(j)
                        pFeatureClass = pFeatureLayer.FeatureClass
                        ' A feature layer with no feature class is skipped.
                        If Not pFeatureClass Is Nothing AndAlso UCase(pFeatureClass.AliasName) = UCase(sFeatureClassAliasName) Then
                            pLayerCls = pFeatureLayer
                            Exit For
                        End If
                    End If
                Next
            End If

            If TypeOf pMap.Layer(i) Is IFeatureLayer Then
                pFeatureLayer = pMap.Layer(i)
                pFeatureClass = pFeatureLayer.FeatureClass
                If Not pFeatureClass Is Nothing AndAlso UCase(pFeatureClass.AliasName) = UCase(sFeatureClassAliasName) Then
                    Return pFeatureLayer
                End If
            End If
        Next
        Return pLayerCls

ErrHandler:
        pLayerCls = Nothing
        MsgBox(Err.Description)
        Return pLayerCls
    End Function


    Public Shared Function CreatePolygonElement(ByRef pPolygon As IGeometry, _
                                                          ByRef lOutLineStyle As esriSimpleLineStyle, _
                                                          ByRef lOutLineWidth As Double, _
                                                          ByRef pColorOutLine As IRgbColor, _
                                                          ByRef lFillStyle As esriSimpleFillStyle, _
                                                          ByRef pColorFill As IRgbColor) As IPolygonElement
        On Error GoTo ErrHandler

        'create a new ILineSymbol for the catchment outline
        Dim pSimpleLineSym As ISimpleLineSymbol
        pSimpleLineSym = New SimpleLineSymbol
        With pSimpleLineSym
            .Width = lOutLineWidth
            .Style = lOutLineStyle
            .Color = pColorOutLine
        End With

        'create a new IFillSymbol for catchment area
        Dim pSimpleFillSym As ISimpleFillSymbol
        pSimpleFillSym = New SimpleFillSymbol
        With pSimpleFillSym
            .Style = lFillStyle
            .Color = pColorFill
            ' The outline has to be attached before the fill symbol is assigned to the element.
            .Outline = pSimpleLineSym
        End With

        'create a new IElement for the catchment
        Dim pPolygonElement As IPolygonElement
        Dim pFillShpElement As IFillShapeElement
        Dim pElement As IElement
        pPolygonElement = New PolygonElement
        pFillShpElement = pPolygonElement
        pFillShpElement.Symbol = pSimpleFillSym
        pElement = pPolygonElement
        pElement.Geometry = pPolygon
        CreatePolygonElement = pElement
        pPolygonElement = Nothing
        pElement = Nothing
        pSimpleLineSym = Nothing
        pSimpleFillSym = Nothing
        Exit Function

ErrHandler:
        ' On failure the function returns Nothing after the message.
        MsgBox("Failed in calling CreatePolygonElement:" & Err.Description)
    End Function

    ''' <summary>
    ''' Return a single-precision value rounded to the requested number of 
    ''' significant digits.
    ''' </summary>
    ''' <param name="val_Renamed"></param>
    ''' <param name="digits"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SignificantDigits(ByVal val_Renamed As Double, ByVal digits As Integer) As Single
        Dim x As Integer
        Dim neg As Boolean
        Dim factor As Double

        ' Handle negative values.
        If val_Renamed < 0 Then
            neg = True
            val_Renamed = -val_Renamed
        End If

        ' Get the scaling factor.
        x = Fix(Log10(val_Renamed))
        If val_Renamed >= 1 Then
            x = x + 1
        End If
        factor = 10 ^ (digits - x)

        ' Round.
        val_Renamed = val_Renamed * factor
        val_Renamed = Fix(val_Renamed + 0.5)
        val_Renamed = val_Renamed / factor

        ' Handle negative values.
        If neg Then
            val_Renamed = -val_Renamed
        End If

        ' Return the result.
        SignificantDigits = val_Renamed
    End Function

    ''' <summary>
    ''' base-10 logarithm
    ''' </summary>
    ''' <param name="X"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Log10(ByVal X As Double) As Double
        ' A non-positive input returns 1 instead of failing, so SignificantDigits maps zero to
        ' zero rather than raising an error on the logarithm.
        If X > 0 Then Return Math.Log(X) / Math.Log(10) Else Return 1
    End Function

    ' Main
    Public Shared Sub Main_Renamed()

    End Sub

    ''' <summary>
    '''   Simplifies a geometry
    '''   Changes geometry to false X Y units of 1/250
    '''   If that is less than 1 then we set the units to one
    '''   Simplifies the geometry
    '''   Reset the original X Y units
    '''   There should be little difference between the original and result
    ''' </summary>
    ''' <param name="pInGeom"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SimplifyGeometry(ByVal pInGeom As IGeometry) As IGeometry
        On Error GoTo ErrHandler
        Dim pSpRef As ISpatialReference
        Dim pTopoOp As ITopologicalOperator2
        Dim parea As IArea
        Dim dResolution, dFalseX, dOldX, dFalseY As Double

        pSpRef = pInGeom.SpatialReference
        pSpRef.GetFalseOriginAndUnits(dFalseX, dFalseY, dOldX)
        ' For units of 1000 this gives 4; for units of 100 it would be 0.4, which is raised to 1.
        dResolution = dOldX / 250
        If dResolution < 1 Then
            dResolution = 1
        End If

        ' The spatial reference object is changed in place, so the original units are put back
        ' right after Simplify.
        pSpRef.SetFalseOriginAndUnits(dFalseX, dFalseY, dResolution)
        pTopoOp = pInGeom
        parea = pTopoOp
        ' Clearing this flag stops Simplify from skipping a geometry already marked as simple.
        pTopoOp.IsKnownSimple_2 = False
        pTopoOp.Simplify()
        pSpRef.SetFalseOriginAndUnits(dFalseX, dFalseY, dOldX)
        ' The input geometry itself is simplified and returned, not a copy.
        Return pTopoOp

ErrHandler:
        ' On any error the original units are put back and the input comes back as it is, with
        ' no message.
        If pSpRef IsNot Nothing AndAlso dOldX <> 0 Then pSpRef.SetFalseOriginAndUnits(dFalseX, dFalseY, dOldX)
        Return pInGeom

    End Function

    ''' <summary>
    '''   creates a ZCurve given the DEM raster and a curve. 
    ''' </summary>
    ''' <param name="pCurve"></param>
    ''' <param name="pDEMRasterLayer"></param>
    ''' <param name="pZCurve"></param>
    ''' <param name="strMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CreateZCurve(ByRef pCurve As ICurve, ByRef pDEMRasterLayer As IRasterLayer, _
                                         ByRef pZCurve As ICurve, Optional ByRef strMsg As String = "") As Boolean
        On Error GoTo ErrHandler

        Dim i As Double
        Dim dZValue As Double

        Dim pIdentify As IIdentify
        pIdentify = pDEMRasterLayer
        Dim pIRasterIdentifyObj As IRasterIdentifyObj
        Dim pIdentifyObjs As IArray
        Dim pPointCurveCopy, pPtCollection As IPointCollection
        pPtCollection = pCurve
        Dim pPoint As IPoint
        Dim strMapTip As String
        pPointCurveCopy = New Polyline
        Dim pZCurveAware As IZAware
        pZCurveAware = pPointCurveCopy
        pZCurveAware.ZAware = True
        i = 0
        ' Cleared here so that only messages from this call come back to the caller.
        strMsg = ""

        'Set up the DEM vertical ratio adjustment
        Dim pExtractParmams As ExtractParams
        pExtractParmams = New ExtractParams
        Dim pGeoDataset As IGeoDataset
        pGeoDataset = pDEMRasterLayer.Raster
        Dim dblZFactor As Double
        ' A factor of 1 is the fallback if the dataset Z factor is not filled in.
        dblZFactor = 1
        Dim bReturn As Boolean
        bReturn = pExtractParmams.GetDatasetZFactor(pGeoDataset, dblZFactor, strMsg)

        For i = 0 To pPtCollection.PointCount - 1
            pPoint = pPtCollection.Point(i)
            pIdentifyObjs = pIdentify.Identify(pPoint)
            If Not pIdentifyObjs Is Nothing Then
                ' Only the first identify result is read.
                pIRasterIdentifyObj = pIdentifyObjs.Element(0)
                strMapTip = pIRasterIdentifyObj.MapTip
                ' Vertices whose map tip is not numeric, such as NoData cells, are dropped. The Z
                ' curve can then have fewer vertices than the input, or none, and still return
                ' True.
                If IsNumeric(strMapTip) Then
                    dZValue = CDbl(strMapTip)
                    pPoint.Z = dZValue * dblZFactor
                    pPointCurveCopy.AddPoint(pPoint)
                End If
            End If

        Next
        pZCurve = pPointCurveCopy
        CreateZCurve = True
        Exit Function

ErrHandler:
        CreateZCurve = False
        strMsg += " " & vbCrLf & "CreateZCurve error " & Err.Description
        Exit Function

    End Function

    ''' <summary>
    '''   Calculates Slope1085 and Slope
    '''   *** Slope1085 Slope between the points at 10% and 85% of the length
    ''' </summary>
    ''' <param name="pLFPZCurve"></param>
    ''' <param name="dZ10"></param>
    ''' <param name="dZ85"></param>
    ''' <param name="dZTo"></param>
    ''' <param name="dZFrom"></param>
    ''' <param name="dSlp"></param>
    ''' <param name="dSlp1085"></param>
    ''' <param name="pPoint10"></param>
    ''' <param name="pPoint85"></param>
    ''' <param name="messages"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ComputeFlowPathParameters(ByRef pLFPZCurve As ICurve, _
                                                        ByRef dZ10 As Double, _
                                                        ByRef dZ85 As Double, _
                                                        ByRef dZTo As Double, _
                                                        ByRef dZFrom As Double, _
                                                        ByRef dSlp As Double, _
                                                        ByRef dSlp1085 As Double, _
                                                        ByRef pPoint10 As IPoint, _
                                                        ByRef pPoint85 As IPoint, _
                                                        Optional ByRef messages As IGPMessages = Nothing) As Boolean
        Try
            'store point L/10
            Dim dLength As Double = pLFPZCurve.Length
            ' These replace any points the caller passed in, so caller-held references are not
            ' written to.
            pPoint10 = New Point
            pPoint85 = New Point
            ' The ratio is measured from the FromPoint, so 0.9 puts pPoint10 at 10% of the length
            ' from the ToPoint and 0.15 puts pPoint85 at 85% from it.
            pLFPZCurve.QueryPoint(esriSegmentExtension.esriNoExtension, 0.9, True, pPoint10)
            pLFPZCurve.QueryPoint(esriSegmentExtension.esriNoExtension, 0.15, True, pPoint85)

            Dim pFromPoint As IPoint = pLFPZCurve.FromPoint
            Dim pToPoint As IPoint = pLFPZCurve.ToPoint
            dZ10 = pPoint10.Z
            dZ85 = pPoint85.Z
            dZFrom = pFromPoint.Z
            dZTo = pToPoint.Z
            If (dLength > 0) Then
                dSlp1085 = (dZ85 - dZ10) / dLength
                ' The two points are 0.75 of the length apart, so this turns rise per total length
                ' into rise per span; for L=1000, Z85=150, Z10=120 this gives 30/1000/0.75 = 0.04.
                dSlp1085 = dSlp1085 / 0.75
                ' This is positive when the FromPoint is higher than the ToPoint.
                dSlp = (dZFrom - dZTo) / dLength
            Else
                ' With zero length the Z outputs are already set, but both slopes keep whatever
                ' the caller passed in.
                Return False
            End If
            Return True
        Catch ex As Exception
            If Not messages Is Nothing Then
                messages.AddWarning("Error in ComputeFlowPathParameters " & ex.ToString())
            End If
            Return False
        End Try
    End Function

    Public Shared Function SetShape(ByRef pFeature As IFeature, ByRef pGeom As IGeometry, ByRef strMsg As String) As Boolean
        Dim bflag As Boolean = True
        Try
            pFeature.Shape = pGeom
        Catch ex As Exception
            ' strMsg is written only on failure.
            strMsg = "SetShape: " + ex.Message
            bflag = False
        End Try

        Return bflag
    End Function

End Class
