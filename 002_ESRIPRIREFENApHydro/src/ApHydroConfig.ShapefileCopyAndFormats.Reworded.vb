' Shared helpers that copy a feature class's schema into a target workspace with field names cut
' to the 10 characters shapefiles allow, find feature classes in a geometric network, measure how
' much of a polygon lies on each value of a raster, and format doubles for display.
' CopyFeatureClass2ShapeFile renames, drops and shortens fields before creating the output class.
' It relies on getUniqueName and a caller-owned name hashtable so that cut-down names do not
' collide. GetIntersectAreas2 uses zonal statistics first, and when the polygon yields no rows it
' identifies the raster at the polygon centroid instead. The formatting functions go through
' FormatParamValue, which picks a banded rounding scheme built on SignificantDigits and Log10.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.PRIREFEN.ApFramework
''' <summary>
''' All members shown are Shared, so callers use them without an ApHydroConfig instance.
''' </summary>
<CLSCompliant(False)> _
Public Class ApHydroConfig
    Inherits ApConfig


#Region "Shared methods"
    ''' <summary>
    ''' If a class named by TONAME (or, without it, the source alias) already opens in pWorkspace,
    ''' it is returned as is: bExist is set True and fields and htFieldNames are left untouched.
    ''' Otherwise a new field set is built, the class is created and bExist is set False.
    ''' htFieldNames is created when Nothing and gathers name pairs across calls, so sharing one
    ''' table over several copies keeps cut-down names distinct. On any exception the error is
    ''' logged and Nothing is returned.
    ''' </summary>
    Public Shared Function CopyFeatureClass2ShapeFile(ByVal pFeatureClass As IFeatureClass, ByVal pWorkspace As IWorkspace, ByRef bExist As Boolean, ByRef htFieldNames As Hashtable, ByVal dParams As dCollection, ByVal cExcludedFields As ApFields, Optional ByVal ShapeFieldName As String = "Shape") As IFeatureClass
        Try
            Dim pOutFeatureClass As IFeatureClass
            ' An empty shape field name falls back to "Shape", the same as the optional default,
            ' so CreateFeatureClass always gets a non-empty geometry field name.
            If ShapeFieldName = "" Then
                ShapeFieldName = "Shape"
            End If
            If htFieldNames Is Nothing Then
                htFieldNames = New Hashtable
            End If
            Dim pUtils As ApUtilsGen = apProgMgr.pUtils
            Dim TrnFields As TrnFields
            Dim sAliasName As String
            Dim sFDName As String
            Dim sConfigKeyword As String
            ' With dParams Nothing, no renames apply and the output takes the source alias name.
            If Not dParams Is Nothing Then
                TrnFields = CType(dParams.GetValue("TRNFIELDS"), TrnFields)
                sAliasName = CType(dParams.GetValueString("TONAME", ""), String)
                sFDName = CType(dParams.GetValueString("FDNAME", ""), String)
                sConfigKeyword = CType(dParams.GetValueString("CONFIGKEYWORD", ""), String)
            End If
            If sAliasName = "" Then
                sAliasName = pFeatureClass.AliasName
            End If
            Dim pWKS As IFeatureWorkspace = pWorkspace
            ' The existence check uses the final output name, so a second call with the same
            ' TONAME gets back the class made by the first.
            pOutFeatureClass = pUtils.OpenFeatureClass(pWorkspace, sAliasName)
            If pOutFeatureClass Is Nothing Then
                bExist = False
                ' copy fields - re-structure new table
                Dim pTable4UpdateFields As IFields = pFeatureClass.Fields
                ' Working on a clone keeps the renames and deletions below away from the source
                ' class's own Fields collection.
                Dim pClone As IClone = pTable4UpdateFields
                Dim pTargetFields As IFields = pClone.Clone
                Dim lIndex As Long
                If Not TrnFields Is Nothing Then
                    ' first rename those record to be updated
                    For Each trnFld As TrnField In TrnFields
                        lIndex = pTargetFields.FindField(trnFld.FromField)
                        If lIndex >= 0 Then
                            Dim pField As IField = pTargetFields.Field(lIndex)
                            Dim pFieldEdit As IFieldEdit
                            Dim pFieldEdit2 As IFieldEdit2
                            ' A rename sets both name and alias; a rename whose FromField is not
                            ' found is skipped without error.
                            If trnFld.FromField <> trnFld.ToField Then
                                pFieldEdit = pField
                                pFieldEdit2 = pFieldEdit
                                pFieldEdit2.AliasName = trnFld.ToField
                                pFieldEdit2.Name = trnFld.ToField
                            End If
                        End If
                    Next
                End If
                pClone = pTargetFields
                Dim pFieldsEdit As IFieldsEdit
                Dim pUpdFields As IFields
                Dim pApFld As ApField
                'delete excluded fields
                If Not cExcludedFields Is Nothing AndAlso cExcludedFields.Count > 0 Then
                    ' Exclusions are looked up after the renames, so cExcludedFields must give
                    ' renamed fields by their ToField names. Each ApField's index is overwritten
                    ' with its current position in the clone, or -1 when absent, and positions
                    ' shift as earlier fields are deleted.
                    pUpdFields = pClone.Clone
                    pFieldsEdit = pUpdFields
                    For Each pApFld In cExcludedFields.Values
                        pApFld.index = pUpdFields.FindField(pApFld.Name)
                        If pApFld.index >= 0 Then
                            Dim pFld As IField = pUpdFields.Field(pApFld.index)
                            pFieldsEdit.DeleteField(pFld)
                        End If
                    Next
                End If
                'rename fields
                If pUpdFields Is Nothing Then
                    ' When nothing was excluded, the field set is cloned here so that pUpdFields
                    ' and pFieldsEdit exist on both paths.
                    pUpdFields = pClone.Clone
                    pFieldsEdit = pUpdFields
                End If
                ' Geometry fields take ShapeFieldName and the OID field keeps its name; every
                ' other field is made to fit the 10-character field name limit.
                For i = 0 To pUpdFields.FieldCount - 1
                    Dim pField As IField = pUpdFields.Field(i)
                    Dim pFieldEdit As IFieldEdit
                    Select Case pField.Type
                        Case esriFieldType.esriFieldTypeGeometry
                            pFieldEdit = pField
                            pFieldEdit.Name = ShapeFieldName
                        Case esriFieldType.esriFieldTypeOID
                        Case Else
                            Dim sFldName As String = pField.Name
                            Dim slen As Integer = sFldName.Length
                            Dim xName As String = sFldName
                            ' Only names of 10 or more characters are cut and checked against
                            ' earlier output names; shorter names only have dots replaced and get
                            ' no collision check. Example: "DRAINAGE_AREA" becomes "DRAINAGE_A",
                            ' or "DRAINAGE_0" if "DRAINAGE_A" is already a value in htFieldNames.
                            If slen >= 10 Then xName = getUniqueName(htFieldNames, Replace(sFldName.Substring(0, 10), ".", "_"))
                            xName = Replace(xName, ".", "_")
                            pFieldEdit = pField
                            pFieldEdit.Name = xName
                            ' HashtableAddValue receives the source name and the output name;
                            ' getUniqueName tests later candidates against the table's values.
                            ApHydroConfig.HashtableAddValue(htFieldNames, sFldName, xName, False)
                    End Select
                Next

                ' The output is created as a simple feature type with no class extension, the
                ' chosen shape field name and an empty configuration keyword.
                pOutFeatureClass = pWKS.CreateFeatureClass(sAliasName, _
                                                        pUpdFields, Nothing, Nothing, _
                                                        esriFeatureType.esriFTSimple, ShapeFieldName, "")
            Else
                bExist = True
            End If
            Return pOutFeatureClass
        Catch ex As Exception
            Write2Log(ex.ToString() + " in CopyFeatureClass2ShapeFile", False, -1, True, "", Nothing)
        End Try
    End Function
    ''' <summary>
    ''' Returns sName unchanged when no value in htNames equals it. Otherwise it keeps the length by
    ''' replacing the last character with a digit 0 to 9, then the last two characters with 10 to
    ''' 99, and returns the first candidate not present. Example: "FLOWLENGTH" taken yields
    ''' "FLOWLENGT0", "FLOWLENGT1", and later "FLOWLENG10". If all 100 are taken, the last one
    ''' tried, ending in 99, is returned; an exception such as htNames being Nothing returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function getUniqueName(ByVal htNames As Hashtable, ByVal sName As String) As String
        Try
            If Not htNames.ContainsValue(sName) Then
                Return sName
            End If
            Dim xName As String = sName.Substring(0, sName.Length - 1)

            For i = 0 To 99
                If i > 9 Then
                    xName = sName.Substring(0, sName.Length - 2)
                End If

                getUniqueName = xName & i
                If Not htNames.ContainsValue(getUniqueName) Then
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Searches the network's simple junction, simple edge and complex edge classes, in that order,
    ''' for a class with the given FeatureClassID, stopping at the first match. Any exception, such
    ''' as a Nothing network, yields False.
    ''' </summary>
    Public Shared Function IsInNetwork(ByVal pGeometricNetWork As IGeometricNetwork, ByVal lFeatureClassID As Long) As Boolean
        Dim bInNetwork As Boolean
        Try
            Dim pEnumFeatureClass1 As IEnumFeatureClass
            pEnumFeatureClass1 = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTSimpleJunction)
            pEnumFeatureClass1.Reset()
            Dim pFeatureClass As IFeatureClass
            pFeatureClass = pEnumFeatureClass1.Next
            Do Until pFeatureClass Is Nothing
                If pFeatureClass.FeatureClassID = lFeatureClassID Then
                    bInNetwork = True
                    Exit Do
                End If
                pFeatureClass = pEnumFeatureClass1.Next
            Loop
            If bInNetwork = False Then
                pEnumFeatureClass1 = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTSimpleEdge)
                pEnumFeatureClass1.Reset()
                pFeatureClass = pEnumFeatureClass1.Next
                Do Until pFeatureClass Is Nothing
                    If pFeatureClass.FeatureClassID = lFeatureClassID Then
                        bInNetwork = True
                        Exit Do
                    End If
                    pFeatureClass = pEnumFeatureClass1.Next
                Loop
            End If
            If bInNetwork = False Then
                pEnumFeatureClass1 = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTComplexEdge)
                pEnumFeatureClass1.Reset()
                pFeatureClass = pEnumFeatureClass1.Next
                Do Until pFeatureClass Is Nothing
                    If pFeatureClass.FeatureClassID = lFeatureClassID Then
                        bInNetwork = True
                        Exit Do
                    End If
                    pFeatureClass = pEnumFeatureClass1.Next
                Loop
            End If
        Catch ex As Exception
            bInNetwork = False
        End Try
        Return bInNetwork
    End Function
    ''' <summary>
    ''' Same three-stage search as IsInNetwork, but it returns the matching class. When nothing
    ''' matches, each loop ends with pFeatureClass at Nothing, so Nothing is returned; exceptions
    ''' also return Nothing.
    ''' </summary>
    Public Shared Function GetNetworkFeatureClass(ByVal pGeometricNetWork As IGeometricNetwork, ByVal lFeatureClassID As Long) As IFeatureClass
        Dim bInNetwork As Boolean
        Dim pEnumFeatureClass1 As IEnumFeatureClass
        Dim pFeatureClass As IFeatureClass
        Try
            pEnumFeatureClass1 = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTSimpleJunction)
            pEnumFeatureClass1.Reset()
            pFeatureClass = pEnumFeatureClass1.Next
            Do Until pFeatureClass Is Nothing
                If pFeatureClass.FeatureClassID = lFeatureClassID Then
                    bInNetwork = True
                    Exit Do
                End If
                pFeatureClass = pEnumFeatureClass1.Next
            Loop
            If bInNetwork = False Then
                pEnumFeatureClass1 = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTSimpleEdge)
                pEnumFeatureClass1.Reset()
                pFeatureClass = pEnumFeatureClass1.Next
                Do Until pFeatureClass Is Nothing
                    If pFeatureClass.FeatureClassID = lFeatureClassID Then
                        bInNetwork = True
                        Exit Do
                    End If
                    pFeatureClass = pEnumFeatureClass1.Next
                Loop
            End If
            If bInNetwork = False Then
                pEnumFeatureClass1 = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTComplexEdge)
                pEnumFeatureClass1.Reset()
                pFeatureClass = pEnumFeatureClass1.Next
                Do Until pFeatureClass Is Nothing
                    If pFeatureClass.FeatureClassID = lFeatureClassID Then
                        bInNetwork = True
                        Exit Do
                    End If
                    pFeatureClass = pEnumFeatureClass1.Next
                Loop
            End If
        Catch ex As Exception
            pFeatureClass = Nothing
        End Try
        Return pFeatureClass
    End Function
    ''' <summary>
    ''' Puts area and raster value pairs for one polygon into dAreas and returns how many were
    ''' added. -1 means failure, with the reason in exMessage; 0 can occur when the centroid
    ''' identify gives no single result. pWsHfc must be the class that holds pPolygonFeature,
    ''' because the filter selects by that feature's OID. dCellArea is the area of one raster cell
    ''' in the units wanted in dAreas.
    ''' </summary>
    Public Shared Function GetIntersectAreas2(ByVal pPolygonFeature As IFeature, ByVal pValueRaster As IRaster, ByRef dAreas As dCollection, _
                               ByVal dCellArea As Double, _
                               ByVal pWsHfc As IFeatureClass, _
                               Optional ByVal pWKSTmp As IWorkspace = Nothing, _
                               Optional ByRef exMessage As String = "", _
                               Optional ByVal sGeoTransformArea As String = "") As Long

        Dim lCount As Long
        Dim pCursor As ICursor
        Dim pTable As ITable
        Dim pRow As IRow
        Dim pQF As IQueryFilter
        Dim pFeatClsDescr As IFeatureClassDescriptor
        Dim pConditionalOp As IConditionalOp
        Dim pZonalOp As IZonalOp
        Try
            Dim dArea As Double
            ' lCount stays -1 as the failure return for every early exit and for the path after an
            ' exception.
            lCount = -1
            Dim pWsGeo As IGeoDataset
            pWsGeo = pValueRaster
            Dim i As Long = 0
            ' Use the FeatureClassDesciptor to specify a polygon featureclass to limit zonal stats
            pQF = New QueryFilter
            ' clip the region for only this polygonfeature
            pQF.WhereClause = pPolygonFeature.Class.OIDFieldName & " = " & pPolygonFeature.OID
            pFeatClsDescr = New FeatureClassDescriptor
            ' The descriptor presents the selected polygon, with its OID field as the value, as a
            ' dataset the zonal operator can take as input.
            pFeatClsDescr.Create(pWsHfc, pQF, pPolygonFeature.Class.OIDFieldName)
            pConditionalOp = New RasterConditionalOp
            pZonalOp = New RasterZonalOp
            Dim pRasterAnalysisEnvironment As IRasterAnalysisEnvironment = pZonalOp
            pRasterAnalysisEnvironment.OutWorkspace = pWKSTmp

            Try
                ' The value raster is passed as the zone dataset, so each table row is one raster
                ' value, and its Count is how many cells of that value fall inside the polygon.
                pTable = pZonalOp.ZonalStatisticsAsTable(pWsGeo, pFeatClsDescr, True)
            Catch ex As Exception
                exMessage = "ZonalStatistics on region raster failed. Check that the watershed covers at least one cell."
                Return lCount
            End Try

            ' NoData values are not included in the cursor
            Try
                pCursor = pTable.Search(Nothing, False)
                pRow = pCursor.NextRow
            Catch ex2 As Exception
                ' A failed search leaves pRow Nothing, so the centroid fallback below still runs,
                ' and its outcome decides the return value.
                exMessage = "pTable is nothing "
            End Try


            If Not pRow Is Nothing Then
                While Not pRow Is Nothing
                    ' Area per value is cell count times cell area, e.g. 250 cells at dCellArea
                    ' 900 gives "225000", stored with that row's Value.
                    dAreas.SetValue(CType(pRow.Value(pTable.FindField("Count")) * dCellArea, String), pRow.Value(pTable.FindField("Value")))
                    i = i + 1
                    pRow = pCursor.NextRow

                End While
            Else
                'get the centroid of the polygon to read the underlying region value
                Dim pGeo1 As IGeometry = pPolygonFeature.ShapeCopy
                ' With no rows, the whole polygon is given the single value under its centroid.
                ' The polygon is projected to the raster's spatial reference only when both
                ' references exist and their names differ, passing sGeoTransformArea to the
                ' projection.
                If Not pPolygonFeature.Shape.SpatialReference Is Nothing Then
                    If Not pWsGeo.SpatialReference Is Nothing Then
                        If pPolygonFeature.Shape.SpatialReference.Name <> pWsGeo.SpatialReference.Name Then
                            pGeo1 = GeometryHelper.projectGeo(CType(pPolygonFeature.ShapeCopy, IGeometry2), pWsGeo.SpatialReference, sGeoTransformArea, "")
                        End If
                    End If
                End If

                ' pArea.Area is in the units of pGeo1, which is the projected copy when projection
                ' happened, so this path does not use dCellArea.
                Dim pArea As IArea = CType(pGeo1, IArea)
                Dim inPoint As IPoint = CType(pArea.Centroid, IPoint)
                Dim pRasLayer As IRasterLayer = New RasterLayer
                pRasLayer.CreateFromRaster(pValueRaster)
                Dim pRastIdentify As IIdentify = pRasLayer
                ' Identify on a raster layer built from pValueRaster returns the cell value at the
                ' centroid as MapTip text; only a one-element result is used, and anything else
                ' leaves i at 0.
                Dim pArray As IArray = pRastIdentify.Identify(inPoint)
                If Not pArray Is Nothing Then
                    If pArray.Count = 1 Then
                        Dim pRastIdentifyObj As IRasterIdentifyObj = pArray.Element(0)
                        If Not pRastIdentifyObj Is Nothing Then
                            s = pRastIdentifyObj.MapTip
                            ' A NoData cell counts as failure (-1) rather than as an empty result,
                            ' since there is no region value to go with the area.
                            If Trim(UCase(s)) = "NODATA" Then
                                exMessage = "NoData value found in the underlying region grid."
                                Return lCount
                            Else
                                dAreas.SetValue(CType(pArea.Area, String), s)
                                i = i + 1
                            End If
                        End If
                    End If
                End If
            End If

            ' i counts entries written: the number of raster values the polygon covers, or 1 on
            ' the centroid path.
            Return i

        Catch ex As Exception
            ApHydroConfig.Write2Log(ex.ToString & " in GetIntersectAreas2", False, -1, True, "", Nothing)
            exMessage = "GetIntersectAreas2 Error : " & ex.ToString
        Finally
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If Not pConditionalOp Is Nothing Then
                Marshal.ReleaseComObject(pConditionalOp)
                pConditionalOp = Nothing
            End If

            If Not pZonalOp Is Nothing Then
                Marshal.ReleaseComObject(pZonalOp)
                pZonalOp = Nothing
            End If

            If Not pFeatClsDescr Is Nothing Then
                Marshal.ReleaseComObject(pFeatClsDescr)
                pFeatClsDescr = Nothing
            End If

            If Not pQF Is Nothing Then
                Marshal.ReleaseComObject(pQF)
                pQF = Nothing
            End If

            If Not pTable Is Nothing Then
                Marshal.ReleaseComObject(pTable)
                pTable = Nothing
            End If
        End Try
        ' Reached only after an exception is caught, since every path inside Try returns; the
        ' result is -1.
        Return lCount
    End Function
#End Region

#Region "Format Double Value "


    ''' <summary>
    ''' Chooses formatting by valformat, ignoring case and surrounding spaces. Empty rounds to 3
    ''' significant digits and returns the plain number (1234.5 gives "1230"). "OSW" and "AK" use
    ''' banded rounding, and anything else is a format pattern, e.g. Format(1234.567, "0.00") gives
    ''' "1234.57". If formatting throws, the plain string conversion of val is returned.
    ''' </summary>
    Public Shared Function FormatParamValue(ByVal val As Double, ByVal valformat As String) As String
        Try

            FormatParamValue = CType(val, String)

            Dim usecase As String = Trim(UCase(valformat))
            Select Case usecase
                Case ""
                    FormatParamValue = SignificantDigits(val, 3)
                Case "OSW"
                    FormatParamValue = FormatNumberOSW(val)
                Case "AK"
                    FormatParamValue = FormatNumberAK(val)
                Case Else
                    FormatParamValue = Format(val, valformat)
            End Select
        Catch ex As Exception

        End Try
        Return FormatParamValue
    End Function

    ''' <summary>
    ''' Rounds by magnitude band. Below 10 it keeps 2 significant digits and from 10 to 100 keeps 3,
    ''' both shown with one decimal via FormatNumber. From 100 to 10000 it keeps 3 and from 10000 up
    ''' keeps 4, shown as plain numbers. Negative values reach the last branch with 3 significant
    ''' digits. Examples: 0.4567 gives 0.46, shown as "0.5"; 47.26 gives "47.3"; 12345.6 gives
    ''' "12350".
    ''' </summary>
    Private Shared Function FormatNumberAK(ByVal value As Double) As String
        Dim v As Double = value
        FormatNumberAK = CType(v, String)
        Try

            If 0 <= value And value < 1 Then
                v = SignificantDigits(value, 2)
                FormatNumberAK = FormatNumber(v, NumDigitsAfterDecimal:=1)
            ElseIf 1 <= value And value < 10 Then
                v = SignificantDigits(value, 2)
                FormatNumberAK = FormatNumber(v, NumDigitsAfterDecimal:=1)
            ElseIf 10 <= value And value < 100 Then
                v = SignificantDigits(value, 3)
                FormatNumberAK = FormatNumber(v, NumDigitsAfterDecimal:=1)
            ElseIf 100 <= value And value < 1000 Then
                v = SignificantDigits(value, 3)
                FormatNumberAK = CType(v, String)
            ElseIf 1000 <= value And value < 10000 Then
                v = SignificantDigits(value, 3)
                FormatNumberAK = CType(v, String)
            ElseIf 10000 <= value And value < 100000 Then
                v = SignificantDigits(value, 4)
                FormatNumberAK = CType(v, String)
            ElseIf 100000 <= value Then
                v = SignificantDigits(value, 4)
                FormatNumberAK = CType(v, String)
            Else
                v = SignificantDigits(value, 3)
                FormatNumberAK = CType(v, String)
            End If
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Same banding as FormatNumberAK but finer. Below 10 it keeps 3 significant digits with two
    ''' decimals, and below 100 keeps 3 with one decimal. From 100, 1000, 10000 and 100000 upward it
    ''' keeps 3, 4, 5 and 6 digits, shown plain; negatives get 3. Examples: 3.14159 gives "3.14";
    ''' 0.012345 gives 0.0123, shown as "0.01"; 123456.7 gives "123457".
    ''' </summary>
    Private Shared Function FormatNumberOSW(ByVal value As Double) As String
        Dim v As Double = value
        FormatNumberOSW = CType(v, String)
        Try

            If 0 <= value And value < 1 Then
                v = SignificantDigits(value, 3)
                FormatNumberOSW = FormatNumber(v, NumDigitsAfterDecimal:=2)
            ElseIf 1 <= value And value < 10 Then
                v = SignificantDigits(value, 3)
                FormatNumberOSW = FormatNumber(v, NumDigitsAfterDecimal:=2)
            ElseIf 10 <= value And value < 100 Then
                v = SignificantDigits(value, 3)
                FormatNumberOSW = FormatNumber(v, NumDigitsAfterDecimal:=1)
            ElseIf 100 <= value And value < 1000 Then
                v = SignificantDigits(value, 3)
                FormatNumberOSW = CType(v, String)
            ElseIf 1000 <= value And value < 10000 Then
                v = SignificantDigits(value, 4)
                FormatNumberOSW = CType(v, String)
            ElseIf 10000 <= value And value < 100000 Then
                v = SignificantDigits(value, 5)
                FormatNumberOSW = CType(v, String)
            ElseIf 100000 <= value Then
                v = SignificantDigits(value, 6)
                FormatNumberOSW = CType(v, String)
            Else
                v = SignificantDigits(value, 3)
                FormatNumberOSW = CType(v, String)
            End If
        Catch ex As Exception

        End Try
        Return FormatNumberOSW
    End Function

    ''' <summary>
    ''' Scales val so the kept digits sit left of the decimal point, rounds half up and scales back;
    ''' the sign is stripped first so negatives round by magnitude. Example, 1234.5 with 3 digits:
    ''' Fix(Log10) is 3, plus 1 since val is at least 1 gives 4, power_10 is 0.1, 123.45 rounds to
    ''' 123, result 1230. For 0.04567 with 2 digits: the exponent is Fix(-1.34) = -1 with no
    ''' increment, power_10 is 1000, 45.67 rounds to 46, result 0.046.
    ''' </summary>
    Public Shared Function SignificantDigits(ByVal val As Double, ByVal digits As Long) As Double
        Try

            Dim exponent As Long
            Dim mantissa As Double
            Dim negative_number As Boolean
            Dim power_10 As Double
            ' Set first so the input value is returned if a later step throws.
            SignificantDigits = val

            If val < 0 Then
                negative_number = True
                val = -val
            End If

            ' Separate the mantissa and exponent.
            exponent = Fix(Log10(val))
            ' For val below 1, Fix truncates the negative logarithm toward zero, which already
            ' gives the right exponent without adding 1.
            If val >= 1 Then exponent = exponent + 1
            power_10 = (10 ^ (digits - exponent))
            val = val * power_10
            val = Fix(val + 0.5)
            val = val / power_10

            If negative_number Then val = -val

            Return val

        Catch ex As Exception
        End Try

        Return SignificantDigits
    End Function

    ''' <summary>
    ''' Base-10 logarithm by change of base. Non-positive X returns 1 instead of failing, so
    ''' SignificantDigits(0, n) scales 0 and returns 0.
    ''' </summary>
    Public Shared Function Log10(ByVal X As Double) As Double
        If X > 0 Then
            Log10 = Math.Log(X) / Math.Log(10)
        Else
            Log10 = 1
        End If
    End Function

#End Region


End Class
