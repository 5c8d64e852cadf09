' Shared GIS helpers for the configuration class: adding a field to a feature class, finding map
' layers by name or by feature class alias, deriving numbers from collected features, and geometry
' tools for polygon graphics, simplification and giving a curve Z values from a raster. The three
' global-parameter functions follow one pattern. They read features from a dCollection under the
' keys "1" to Count and fill a 1-based array or running sums. They reduce those values, write the
' result into the named output field of pFeatureNew and call Store. They return 0 on success and a
' non-zero value on failure instead of raising, while AddField, the layer lookups and
' CreatePolygonElement report errors in a message box.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.PRIREFEN.GDB.ApConstants
Imports ESRI.PRIREFEN.GDB.ApLayerKeys
Imports ESRI.PRIREFEN.GDB.ApFunctions
Imports GDB = ESRI.PRIREFEN.GDB
Imports UID = ESRI.PRIREFEN.UniqueIDMgr
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.FW
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ENV
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApConstants
Imports WshpTools = ESRI.PRIREFEN.WshpTools
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System.Data
Imports ESRI.PRIREFEN.ApHydro

Partial Public Class ApConfigWSHP
    Inherits ApConfig

#Region "Module Level Constants, Enumerated Types and Variables"

#Region "Public Structures"

#End Region


#End Region

#Region "Declarations of Private Functions"
#End Region

#Region "Declarations of Public Functions"

#Region "Data Management Functions"
    ''' <summary>
    ''' Add a field to a feature class
    '''</summary>
    Public Shared Sub AddField(ByRef pFeatureCls As IFeatureClass, ByRef sFieldName As String, ByRef isN As Boolean, ByRef fieldType As esriFieldType, ByRef fieldLength As Short, Optional ByRef fieldPrecision As Short = 0, Optional ByRef fieldScale As Short = 0)
        ' A new Field is built through IFieldEdit and handed to the feature class; any COM error
        ' raised while setting its properties or adding it ends in the message box, and no field
        ' is added.
        On Error GoTo Handler
        Dim pFIEdit As IFieldEdit
        pFIEdit = New Field
        Dim pField As IField
        Dim pFEdit As IFieldEdit

        pFEdit = pFIEdit
        pFEdit.Name = sFieldName
        pFEdit.IsNullable = isN 'Note:Shapefile can only accept a null value in a field
        pFEdit.Type = fieldType
        pFEdit.Length = fieldLength


        ' Precision and scale are set only when positive, so their default 0 leaves the data
        ' source defaults; a Double with precision 10 and scale 2 sets both, while a String field
        ' passes neither.
        If (fieldPrecision > 0) Then
            pFEdit.Precision = fieldPrecision
        End If

        If (fieldScale > 0) Then
            pFEdit.Scale = fieldScale
        End If

        ' Clearing pFEdit drops only the second interface reference; pFIEdit still points at the
        ' same field object, which is then passed on as IField.
        pFEdit = Nothing
        pField = pFIEdit
        pFeatureCls.AddField(pField)

        Exit Sub
Handler:
        MsgBox("dbUtil.AddField: " & Err.Description)
    End Sub
    ''' <summary>
    ''' Finds a layer by name, ignoring case, among the map's top-level layers and the direct
    ''' children of top-level group layers; deeper nesting is not searched, and Nothing comes back
    ''' when nothing matches or on error.
    ''' </summary>
    Public Shared Function ReturnLayer(ByRef pMap As IMap, ByRef sLayerName As String) As ESRI.ArcGIS.Carto.ILayer
        ReturnLayer = Nothing
        On Error GoTo Handler
        Dim i, j As Short
        Dim pLayer As ESRI.ArcGIS.Carto.ILayer
        Dim pGroupLayer As ESRI.ArcGIS.Carto.IGroupLayer
        Dim saVal() As String
        Dim pCompositeLayer As ESRI.ArcGIS.Carto.ICompositeLayer

        ' When StringParser reports a single part, the name is looked up as a plain layer name;
        ' otherwise control drops to the group-qualified search below.
        If (StringParser(sLayerName, ":", saVal) = 1) Then
            For i = 0 To pMap.LayerCount - 1
                'Level 0 layer 
                If TypeOf pMap.Layer(i) Is IGroupLayer Then
                    pGroupLayer = pMap.Layer(i)
                    If (UCase(pGroupLayer.Name) = UCase(saVal(0))) Then
                        ReturnLayer = pGroupLayer
                        Exit For
                    End If

                    ' After the group's own name, each direct child of that group is compared
                    ' through ICompositeLayer.
                    pCompositeLayer = pGroupLayer
                    For j = 0 To pCompositeLayer.Count - 1
                        If UCase(pCompositeLayer.Layer(j).Name) = UCase(saVal(0)) Then
                            pLayer = pCompositeLayer.Layer(j)
                            ReturnLayer = pLayer
                            Exit For
                        End If
                    Next j
                End If
                ' pMap.Layer already returns ILayer, so this test holds for each non-null layer,
                ' group layers included.
                If TypeOf pMap.Layer(i) Is ESRI.ArcGIS.Carto.ILayer Then
                    pLayer = pMap.Layer(i)
                    If (UCase(pLayer.Name) = UCase(saVal(0))) Then
                        ReturnLayer = pLayer
                        Exit For
                    End If
                End If
            Next
            Exit Function
        End If

        'Level 1 layer 
        For i = 0 To pMap.LayerCount - 1
            If TypeOf pMap.Layer(i) Is IGroupLayer Then
                pGroupLayer = pMap.Layer(i)
                If (UCase(pGroupLayer.Name) = UCase(saVal(0))) Then
                    pCompositeLayer = pGroupLayer
                    For j = 0 To pCompositeLayer.Count - 1
                        If UCase(pCompositeLayer.Layer(j).Name) = UCase(saVal(1)) Then
                            pLayer = pCompositeLayer.Layer(j)
                            ReturnLayer = pLayer
                            Exit For
                        End If
                    Next j
                End If
            End If
        Next
        Exit Function
Handler:
        ReturnLayer = Nothing
        MsgBox(Err.Description)
    End Function
    ''' <summary>
    ''' Return the feature layer by the feature class's AliasName 
    ''' </summary>
    Public Shared Function ReturnLayerByFeatureClassAliasName(ByRef pMap As IMap, ByRef sFeatureClassAliasName As String) As IFeatureLayer
        ' Returns the first feature layer in map order whose feature class AliasName equals the
        ' argument ignoring case; a group's children are checked before the next top-level layer.
        ReturnLayerByFeatureClassAliasName = Nothing
        On Error GoTo Handler
        Dim i, j As Short
        Dim pLayer As IFeatureLayer
        Dim pCompositeLayer As ICompositeLayer

        For i = 0 To pMap.LayerCount - 1
            'Level 0 layer 
            If TypeOf pMap.Layer(i) Is IGroupLayer Then
                pCompositeLayer = pMap.Layer(i)
                For j = 0 To pCompositeLayer.Count - 1
                    If TypeOf pCompositeLayer.Layer(j) Is IFeatureLayer Then
                        pLayer = pCompositeLayer.Layer(j)
                        ' Layers whose FeatureClass is Nothing are skipped instead of raising on
                        ' AliasName.
                        If pLayer.FeatureClass IsNot Nothing AndAlso UCase(pLayer.FeatureClass.AliasName) = UCase(sFeatureClassAliasName) Then
                            ReturnLayerByFeatureClassAliasName = pLayer
                            Exit For
                        End If
                    End If

                Next j
                ' The Exit For above only leaves the child loop; this line stops the outer loop
                ' once a child has matched.
                If ReturnLayerByFeatureClassAliasName IsNot Nothing Then Exit For
            End If
            If TypeOf pMap.Layer(i) Is IFeatureLayer Then
                pLayer = pMap.Layer(i)
                If pLayer.FeatureClass IsNot Nothing AndAlso (UCase(pLayer.FeatureClass.AliasName) = UCase(sFeatureClassAliasName)) Then
                    ReturnLayerByFeatureClassAliasName = pLayer
                    Exit For
                End If
            End If
        Next
        Exit Function
Handler:
        ReturnLayerByFeatureClassAliasName = Nothing
        MsgBox(Err.Description)
    End Function

    ''' <summary>
    ''' Summarize a field of the collected features and store the result in the output field of the new feature
    ''' </summary>
    Public Shared Function GetGlobalParameter(ByVal pFeaturedCollection As dCollection, ByRef pFeatureLocal As IFeature, ByRef pFeatureNew As IFeature, ByRef sInputField As String, ByRef sOutputField As String, ByRef sWeightedField As String, ByRef sOperation As String, Optional ByRef bIgnoreNull As Boolean = False, Optional ByRef exmessage As String = "") As Integer
        Dim eOperation As ApSummarizeOperation
        Dim iInField As Short
        Dim vValues() As Object
        On Error GoTo Handler
        Dim pFeature As IFeature
        Dim i, lCount As Integer
        Dim iOutField, iWeightField As Short
        Dim lNum As Integer
        Dim dbResult, dbSum, dbWeight As Double
        Dim iErr As Short

        ' The operation text is trimmed and upper-cased before matching; WEIGHTEDAVERAGE is
        ' handled separately below, and any other unmatched text leaves eOperation at its default
        ' 0.
        Select Case Trim(UCase(sOperation))
            Case "SUM"
                eOperation = ApSummarizeOperation.ApSum
            Case "AVERAGE"
                eOperation = ApSummarizeOperation.ApAverage
            Case "MINIMUM"
                eOperation = ApSummarizeOperation.ApMin
            Case "MAXIMUM"
                eOperation = ApSummarizeOperation.ApMax
            Case "COUNT"
                eOperation = ApSummarizeOperation.ApCount
            Case "MEDIAN"
                eOperation = ApSummarizeOperation.ApMedian
            Case "MODE"
                eOperation = ApSummarizeOperation.ApMode
            Case "STANDARDDEVIATION"
                eOperation = ApSummarizeOperation.ApStandardDeviation
        End Select

        ' Items are read by the string keys "1" to Count, so the collection must be keyed that
        ' way.
        lCount = pFeaturedCollection.Count
        iErr = 0
        lNum = 0
        i = 0
        ' The sums are seeded with pFeatureLocal's own output value times its weight. Example:
        ' local output 10 with weight 2 and one feature with input 4 and weight 3 gives (20 + 12)
        ' / (2 + 3) = 6.4.
        If Trim(UCase(sOperation)) = "WEIGHTEDAVERAGE" Then
            iOutField = pFeatureLocal.Class.FindField(sOutputField)
            iWeightField = pFeatureLocal.Class.FindField(sWeightedField)
            If Not (iOutField = -1) And Not (iWeightField = -1) Then
                If Not IsDBNull(pFeatureLocal.Value(iOutField)) Then
                    If Not IsDBNull(pFeatureLocal.Value(iWeightField)) Then
                        dbSum = pFeatureLocal.Value(iOutField) * pFeatureLocal.Value(iWeightField)
                        dbWeight = pFeatureLocal.Value(iWeightField)
                    Else
                        iErr = 1
                        GoTo Handler
                    End If
                Else
                    iErr = 1
                    GoTo Handler
                End If
            Else
                iErr = 1
                GoTo Handler
            End If

            ' A missing field or a null input or weight on any feature aborts the whole
            ' calculation with -1; no feature is skipped.
            For i = 1 To lCount
                pFeature = pFeaturedCollection.GetValue(CStr(i))
                If pFeature IsNot Nothing Then
                    iInField = pFeature.Class.FindField(sInputField)
                    iWeightField = pFeature.Class.FindField(sWeightedField)
                End If
                If Not (iInField = -1) And Not (iWeightField = -1) Then
                    If Not IsDBNull(pFeature.Value(iInField)) Then
                        If Not IsDBNull(pFeature.Value(iWeightField)) Then
                            dbSum = dbSum + pFeature.Value(iInField) * pFeature.Value(iWeightField)
                            dbWeight = dbWeight + pFeature.Value(iWeightField)
                        Else
                            iErr = 1
                            GoTo Handler
                        End If
                    Else
                        iErr = 1
                        GoTo Handler
                    End If
                Else
                    iErr = 1
                    GoTo Handler
                End If
            Next

            ' A total weight of zero returns -1 instead of dividing by zero.
            If dbWeight <> 0 Then
                dbResult = dbSum / dbWeight
            Else
                iErr = 1
                GoTo Handler
            End If
        Else
            ' This is the only place that fills exmessage; other failures leave it as it was.
            If eOperation = 0 Then
                iErr = 1
                exmessage = "Invalid operation " & sOperation & " configured for the global parameter. Check the configuration."
                GoTo Handler
            End If

            ' vValues is 1-based with slot 0 unused: slot 1 holds pFeatureLocal's current output
            ' value and slots 2 to lNum the collected inputs. For example, a local value of 5 and
            ' features with 3 and 7 give vValues(1..3) = 5, 3, 7, so GetStatistics receives lNum =
            ' 3 values.
            iOutField = pFeatureLocal.Class.FindField(sOutputField)
            If iOutField <> -1 Then
                If Not IsDBNull(pFeatureLocal.Value(iOutField)) Then
                    ReDim Preserve vValues(1)
                    vValues(1) = pFeatureLocal.Value(iOutField)
                Else
                    iErr = 1
                    GoTo Handler
                End If
            Else
                iErr = 1
                GoTo Handler
            End If

            i = 0
            lNum = 1
            For i = 1 To lCount
                ' A Nothing item raises on the later Value call, and the function then returns -1.
                pFeature = pFeaturedCollection.GetValue(CStr(i))
                If pFeature IsNot Nothing Then
                    iInField = pFeature.Class.FindField(sInputField)
                End If
                If iInField >= 0 Then
                    If Not IsDBNull(pFeature.Value(iInField)) Then
                        lNum = lNum + 1
                        ReDim Preserve vValues(lNum)
                        vValues(lNum) = pFeature.Value(iInField)
                    Else
                        iErr = 1
                        GoTo Handler
                    End If
                Else
                    iErr = 1
                    GoTo Handler
                End If
            Next

            dbResult = GetStatistics(vValues, lNum, eOperation)
        End If

        ' The output field is looked up again on pFeatureNew, whose class may differ from
        ' pFeatureLocal's; Store commits the new value.
        iOutField = pFeatureNew.Class.FindField(sOutputField)
        If iOutField <> -1 Then
            pFeatureNew.Value(iOutField) = dbResult
            pFeatureNew.Store()
        Else
            iErr = 1
            GoTo Handler
        End If
        Return 0
' Checked failures and runtime errors both reach Return -1, so callers see only 0 or -1.
Handler:
        If iErr = 0 Then
            GetGlobalParameter = -1 * Err.Number
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Store the difference of two fields of the feature in its output field
    ''' </summary>
    Public Shared Function GetGlobalParameterRelief(ByRef pFeatureNew As IFeature, ByRef sInputField1 As String, ByRef sInputField2 As String, ByRef sOutputField As String) As Integer
        ' Stores field1 minus field2 of the same feature, so 120 and 80 store 40. With a Nothing
        ' feature, iErr is set, the Else block is skipped and execution falls into Handler,
        ' returning -1.
        On Error GoTo Handler
        Dim iField1, iField2, iOutField As Short
        Dim dbRelief As Double
        Dim iErr As Short = 0

        If pFeatureNew Is Nothing Then
            iErr = 1
        Else
            iField1 = pFeatureNew.Class.FindField(sInputField1)
            iField2 = pFeatureNew.Class.FindField(sInputField2)
            If Not (iField1 = -1) And Not (iField2 = -1) Then
                If Not IsDBNull(pFeatureNew.Value(iField1)) Then
                    If Not IsDBNull(pFeatureNew.Value(iField2)) Then
                        dbRelief = pFeatureNew.Value(iField1) - pFeatureNew.Value(iField2)
                    Else
                        iErr = 1
                        GoTo Handler
                    End If
                Else
                    iErr = 1
                    GoTo Handler
                End If
            Else
                iErr = 1
                GoTo Handler
            End If

            iOutField = pFeatureNew.Class.FindField(sOutputField)
            If iOutField <> -1 Then
                pFeatureNew.Value(iOutField) = dbRelief
                pFeatureNew.Store()
            Else
                iErr = 1
                GoTo Handler
            End If
            Return 0
        End If
Handler:
        ' A runtime error leaves iErr at 0, so the negated Err.Number is returned; checked
        ' failures return -1.
        If iErr = 0 Then
            Return -1 * Err.Number
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Store the range of two fields of the collected features, bounded by the configured minimum and maximum, in the output field
    ''' </summary>
    Public Shared Function GetGlobalParameterRange(ByVal pFeaturedCollection As dCollection, ByRef pFeatureNew As IFeature, ByRef cApFields As ApFields, ByRef sInputField1 As String, ByRef sInputField2 As String, ByRef sOutputField As String, Optional ByRef bIgnoreNull As Boolean = False) As Integer
        Dim iField1, iField2 As Short
        Dim vValues() As Object
        On Error GoTo Handler
        ' MINVALUE and MAXVALUE come from the output field's ApField additional parameters, read
        ' with ";" and "=" as separators. Both must be non-empty or -1 is returned, and text that
        ' won't convert to Double raises.
        Dim pApField As ApField = cApFields.GetApFieldByTagName(sOutputField)
        Dim pFeature As IFeature
        Dim i, lCount As Integer
        Dim iOutField As Short
        Dim lNum As Integer
        Dim dbMin, dbRange, dbMinValue, dbMaxValue As Double
        Dim iErr As Short
        Dim pParams As dCollection

        pParams = pApField.GetAdditionalParams("", ";", "=", False)
        lCount = pFeaturedCollection.Count

        If pParams.GetValue("MINVALUE") <> "" Then
            dbMinValue = pParams.GetValue("MINVALUE")
            ReDim Preserve vValues(1)
            vValues(1) = dbMinValue
        Else
            iErr = 1
            GoTo Handler
        End If

        If pParams.GetValue("MAXVALUE") <> "" Then
            dbMaxValue = pParams.GetValue("MAXVALUE")
            ' Final layout: slot 1 holds MINVALUE, slots 2 to lCount+1 the field1 values, slot
            ' lCount+2 MAXVALUE, and slots lCount+3 to 2*lCount+2 the field2 values. Each ReDim
            ' Preserve in the loop keeps the slots already filled.
            ReDim Preserve vValues(lCount + 2)
            vValues(lCount + 2) = dbMaxValue
        Else
            iErr = 1
            GoTo Handler
        End If

        iErr = 0
        i = 0
        lNum = 1
        For i = 1 To lCount
            pFeature = pFeaturedCollection.GetValue(CStr(i))
            If pFeature IsNot Nothing Then
                iField1 = pFeature.Class.FindField(sInputField1)
                iField2 = pFeature.Class.FindField(sInputField2)
            End If
            If iField1 >= 0 And iField2 >= 0 Then
                If Not IsDBNull(pFeature.Value(iField1)) And Not IsDBNull(pFeature.Value(iField2)) Then
                    lNum = lNum + 1
                    ReDim Preserve vValues(lCount + 1 + lNum)
                    vValues(lNum) = pFeature.Value(iField1)
                    vValues(lCount + lNum + 1) = pFeature.Value(iField2)
                Else
                    iErr = 1
                    GoTo Handler
                End If
            Else
                iErr = 1
                GoTo Handler
            End If
        Next

        ' 2*lNum equals 2*lCount+2 and covers every filled slot. With min 0, max 100 and pairs
        ' (20,150) and (30,40), the slots hold 0, 20, 30, 100, 150, 40, so ApMax minus ApMin gives
        ' 150. Because the configured bounds are among the values, the result is never below
        ' MAXVALUE minus MINVALUE; an empty collection gives exactly that difference.
        dbMin = GetStatistics(vValues, 2 * lNum, ApSummarizeOperation.ApMin)
        dbRange = GetStatistics(vValues, 2 * lNum, ApSummarizeOperation.ApMax) - dbMin

        iOutField = pFeatureNew.Class.FindField(sOutputField)
        If iOutField <> -1 Then
            pFeatureNew.Value(iOutField) = dbRange
            pFeatureNew.Store()
        Else
            iErr = 1
            GoTo Handler
        End If
        Return 0
Handler:
        If iErr = 0 Then
            GetGlobalParameterRange = -1 * Err.Number
        End If
        Return -1
    End Function

    Public Shared Function CreatePolygonElement(ByRef pPolygon As IGeometry, _
                                       ByRef lOutLineStyle As ESRI.ArcGIS.Display.esriSimpleLineStyle, _
                                       ByRef lOutLineWidth As Double, _
                                       ByRef pColorOutLine As ESRI.ArcGIS.Display.IRgbColor, _
                                       ByRef lFillStyle As ESRI.ArcGIS.Display.esriSimpleFillStyle, _
                                       ByRef pColorFill As ESRI.ArcGIS.Display.IRgbColor) As ESRI.ArcGIS.Carto.IPolygonElement
        ' The line symbol becomes the fill symbol's outline, and the fill is assigned through
        ' IFillShapeElement before the geometry is set; on error a message box is shown and
        ' Nothing is returned.
        On Error GoTo Handler
        Dim pSimpleLineSymbol As ESRI.ArcGIS.Display.ISimpleLineSymbol

        Dim pSimpleFillSymbol As ESRI.ArcGIS.Display.ISimpleFillSymbol

        Dim pPolygonElement As ESRI.ArcGIS.Carto.IPolygonElement
        Dim pElement As ESRI.ArcGIS.Carto.IElement

        pSimpleLineSymbol = New ESRI.ArcGIS.Display.SimpleLineSymbol
        pSimpleLineSymbol.Width = lOutLineWidth
        pSimpleLineSymbol.Style = lOutLineStyle
        pSimpleLineSymbol.Color = pColorOutLine

        pSimpleFillSymbol = New ESRI.ArcGIS.Display.SimpleFillSymbol
        pSimpleFillSymbol.Style = lFillStyle
        pSimpleFillSymbol.Color = pColorFill

        pSimpleFillSymbol.Outline = pSimpleLineSymbol

        pPolygonElement = New ESRI.ArcGIS.Carto.PolygonElement
        CType(pPolygonElement, ESRI.ArcGIS.Carto.IFillShapeElement).Symbol = pSimpleFillSymbol

        pElement = pPolygonElement
        pElement.Geometry = pPolygon
        CreatePolygonElement = pElement

        pSimpleLineSymbol = Nothing
        pSimpleFillSymbol = Nothing
        Exit Function
Handler:
        MsgBox("Failed in calling CreatePolygonElement:" & Err.Description)
    End Function

    ''' <summary>
    ''' Rounding works on the magnitude and the sign is restored afterwards, so halves round away
    ''' from zero: -2.5 with 1 digit gives -3.
    ''' </summary>
    Public Function SignificantDigits(ByVal val_Renamed As Double, ByVal digits As Integer) As Single
        Dim isNeg As Boolean
        If val_Renamed < 0.0# Then
            isNeg = True
            val_Renamed = -val_Renamed
        End If
        ' Get the log base 10 of the number.
        Dim lg As Integer = Fix(Log10(val_Renamed))
        ' Fix truncates toward zero, so for 0.00456 with 2 digits Log10 is -2.34, lg is -2, the
        ' factor is 10^4, 45.6 rounds to 46 and the result is 0.0046. For 1234.5, lg becomes 4,
        ' the factor is 0.01, 12.345 rounds to 12 and the result is 1200.
        If val_Renamed >= 1 Then lg += 1
        ' Remove the integer part of the number.
        Dim factor As Double = 10 ^ (digits - lg)
        val_Renamed *= factor
        ' Round the number.
        val_Renamed = Fix(val_Renamed + 0.5)
        ' Restore the integer part of the number.
        val_Renamed /= factor
        If isNeg Then val_Renamed = -val_Renamed
        ' Return the result.
        Return CSng(val_Renamed)
    End Function

    ''' <summary>
    ''' Uses the ratio of natural logs; a zero or negative input returns 1, so SignificantDigits(0,
    ''' d) scales zero and still returns 0.
    ''' </summary>
    Public Function Log10(ByVal X As Double) As Double
        ' Make sure the value is positive.
        If X > 0 Then
            Return Math.Log(X) / Math.Log(10)
        Else
            Return 1
        End If
    End Function

#End Region

    Public Shared Sub Main_Renamed()
    End Sub

    ''' <summary>
    ''' The spatial reference's XY units are divided by 250 with a floor of 1 (1,000,000 becomes
    ''' 4000 and 100 becomes 1), then restored after Simplify. The returned object is the input
    ''' geometry itself, simplified in place.
    ''' </summary>
    Public Shared Function SimplifyGeometry(ByVal pInGeom As IGeometry) As IGeometry
        Dim pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator2
        Dim pSpatialRef As ISpatialReference
        Dim xOrig As Double, yOrig As Double, scaleFact As Double, scaleFactnew As Double
        On Error GoTo Handler

        'Save original scale factor and set minimal tolerance for simplification
        pSpatialRef = pInGeom.SpatialReference
        pSpatialRef.GetFalseOriginAndUnits(xOrig, yOrig, scaleFact)
        scaleFactnew = scaleFact / 250.0
        If (scaleFactnew < 1) Then scaleFactnew = 1
        pSpatialRef.SetFalseOriginAndUnits(xOrig, yOrig, scaleFactnew)


        pTopoOp = pInGeom
        Dim pArea As ESRI.ArcGIS.Geometry.IArea
        pArea = pTopoOp

        ' If the geometry is still flagged as known simple, Simplify may skip the work.
        pTopoOp.IsKnownSimple = False   'Must do this to force re-calculation

        pTopoOp.Simplify()

        'Reset original spatial reference tolerance
        pSpatialRef.SetFalseOriginAndUnits(xOrig, yOrig, scaleFact)

        SimplifyGeometry = pTopoOp
        Exit Function
Handler:
        ' On error the original units are put back and the input geometry is returned unsimplified.
        If pSpatialRef IsNot Nothing AndAlso scaleFact <> 0 Then pSpatialRef.SetFalseOriginAndUnits(xOrig, yOrig, scaleFact)
        SimplifyGeometry = pInGeom

    End Function

    ''' <summary>
    ''' For each vertex, the DEM layer is identified at that point and the first result's MapTip is
    ''' read. A numeric value sets Z to that value times the Z factor, and the vertex goes onto a
    ''' new Z-aware Polyline whatever the input curve type. Vertices with no result or a non-numeric
    ''' MapTip are dropped, so the output can have fewer vertices, or none, and still return True.
    ''' </summary>
    Public Shared Function CreateZCurve(ByRef pCurve As ICurve, ByRef pDEMRasterLayer As IRasterLayer, ByRef pZCurve As ICurve, Optional ByRef strMsg As String = "") As Boolean
        On Error GoTo Handler
        Dim pIdentify As IIdentify
        pIdentify = pDEMRasterLayer
        Dim sVal As String
        Dim x As Double
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pIArray As ESRI.ArcGIS.esriSystem.IArray
        Dim pPointColl As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pPointCollection As ESRI.ArcGIS.Geometry.IPointCollection

        pPointCollection = New ESRI.ArcGIS.Geometry.Polyline
        CType(pPointCollection, IZAware).ZAware = True

        pPointColl = pCurve

        x = 0
        strMsg = ""
        Dim pExtractParams As New ExtractParams
        Dim dbZFactor As Double
        Dim pGeoDataset As IGeoDataset = CType(pDEMRasterLayer.Raster, IGeoDataset)
        dbZFactor = 1
        ' dbZFactor starts at 1, so values pass unscaled if GetDatasetZFactor leaves it unchanged;
        ' with a factor of 2, a MapTip of "250" gives Z 500. Any text that call writes to strMsg
        ' is kept.
        pExtractParams.GetDatasetZFactor(pGeoDataset, dbZFactor, strMsg)
        For x = 0 To pPointColl.PointCount - 1
            pPoint = pPointColl.Point(x)
            pIArray = pIdentify.Identify(pPoint)

            If (pIArray IsNot Nothing) Then
                sVal = CType(pIArray.Element(0), IRasterIdentifyObj).MapTip
                If (IsNumeric(sVal) = True) Then
                    Dim dbZ As Double = CDbl(sVal)
                    pPoint.Z = dbZ * dbZFactor
                    pPointCollection.AddPoint(pPoint)
                End If
            End If
        Next
        ' pZCurve is the ByRef result; on error it is left unchanged, False is returned and the
        ' error text is appended to strMsg.
        pZCurve = pPointCollection
        CreateZCurve = True
        Exit Function
Handler:
        CreateZCurve = False
        strMsg = strMsg & " " & vbNewLine & "CreateZCurve error " & Err.Description

    End Function

#End Region


End Class
