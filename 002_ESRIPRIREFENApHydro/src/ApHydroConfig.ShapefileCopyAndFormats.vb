' Converts geodatabase feature classes into shapefile-ready schemas, measures how a watershed
' polygon splits across the zones of a region raster, finds geometric network classes and nearest
' line features, and formats numbers in fixed significant-digit styles. CopyFeatureClass2ShapeFile
' reworks a cloned field set by renaming, excluding and shortening fields, and getUniqueName keeps
' the truncated names distinct through the shared htFieldNames table. FormatParamValue routes to
' FormatNumberAK or FormatNumberOSW, both built on SignificantDigits, which in turn relies on this
' class's Log10. GetIntersectAreas2 and GetLinearReference release their COM objects in Finally
' blocks and report failures through return values, exMessage or the log.
Imports System.IO
Imports System.Collections.Generic
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Windows.Forms
Imports System.Math
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApHydroConfig
    Inherits ESRI.PRIREFEN.ApHydro.ApConfig


    'n30a: revised heavily to using dCollection type parameters
    Public Shared Function CopyFeatureClass2ShapeFile(ByVal pFeatureClass As IFeatureClass, ByVal pWorkspace As IWorkspace, ByRef bExist As Boolean, ByRef htFieldNames As Hashtable, _
            dParams As dCollection, cExcludedFields As ApFields, Optional ByVal ShapeFieldName As String = "Shape") As IFeatureClass
        ' Returns the existing feature class named sOutFC when one opens in pWorkspace, with
        ' bExist True and no schema check. Otherwise it builds a new class from a cloned schema,
        ' so the source class's fields are left untouched. Any exception is logged, and whatever
        ' pOutFC holds at that point, possibly Nothing, is returned.
        Dim pOutFC As IFeatureClass = Nothing
        Try
            ' An empty shape name falls back to "Shape", so the renamed geometry field and
            ' CreateFeatureClass's shape-field argument always agree.
            If ShapeFieldName = "" Then ShapeFieldName = "Shape"
            ' htFieldNames is ByRef, so a table created here is handed back to the caller, who can
            ' pass it to later calls to keep names unique across them.
            If htFieldNames Is Nothing Then htFieldNames = New System.Collections.Hashtable

            Dim pProg As ApUtilsGen = apProgMgr.pUtils

            ' extract params
            Dim pTrnFields As TrnFields
            Dim sOutFC As String, sKy As String
            If dParams IsNot Nothing Then
                pTrnFields = dParams.GetValue("TRNFIELDS")
                sOutFC = dParams.GetValueString("TONAME", "")
                Dim sFieldName As String = dParams.GetValueString("FDNAME", "")
                sKy = dParams.GetValueString("CONFIGKEYWORD", "")

            End If
            ' Without a TONAME parameter, the output takes the source class's alias name.
            If sOutFC = "" Then sOutFC = pFeatureClass.AliasName


            Dim pFWks As IFeatureWorkspace = pWorkspace
            pOutFC = pProg.OpenFeatureClass(pWorkspace, sOutFC)

            If pOutFC Is Nothing Then
                bExist = False

                'cleanup schema

                Dim pFields As IFields
                ' Cloning the field set means the renames below edit a copy, not the source
                ' feature class's schema.
                Dim pCl As IClone = pFeatureClass.Fields
                pFields = pCl.Clone
                If pTrnFields IsNot Nothing Then
                    For Each oTrn As TrnField In pTrnFields
                        ' Renames apply only to fields present in the source. A TrnField whose
                        ' FromField isn't found is skipped, and one that maps a field to the same
                        ' name is left alone.
                        Dim ifd As Long = pFields.FindField(oTrn.FromField)
                        If ifd >= 0 Then
                            Dim pField As IField = pFields.Field(ifd)
                            Dim pFieldEdit2 As IFieldEdit2
                            Dim pFieldEdit As IFieldEdit
                            If oTrn.FromField <> oTrn.ToField Then
                                pFieldEdit = pField
                                pFieldEdit2 = pField
                                pFieldEdit2.AliasName = oTrn.ToField
                                pFieldEdit2.Name = oTrn.ToField
                            End If
                        End If
                    Next
                End If
                ' The renamed field set becomes the clone source for the next stage, so exclusion
                ' names must match the ToField names of any renamed fields.
                pCl = pFields


                Dim pEx As ApFields = cExcludedFields
                ' remove any fields in exclude list
                Dim pFieldsExEdit As IFieldsEdit
                Dim pFieldsEx As IFields
                pFieldsExEdit = Nothing
                If pEx IsNot Nothing AndAlso pEx.Count > 0 Then

                    pFieldsEx = pCl.Clone
                    pFieldsExEdit = pFieldsEx
                    For Each oEx As ApField In pEx.Values
                        ' Each excluded ApField has its index overwritten with its position in the
                        ' working set at lookup time, or -1 when absent. Earlier deletions shift
                        ' the positions of later fields.
                        oEx.index = pFieldsEx.FindField(oEx.Name)
                        If oEx.index >= 0 Then
                            Dim pField As IField = pFieldsEx.Field(oEx.index)
                            pFieldsExEdit.DeleteField(pField)
                        End If
                    Next
                End If
                ' With no exclusions a fresh clone is still taken, so the loop below always edits
                ' a copy.
                If pFieldsEx Is Nothing Then
                    pFieldsEx = DirectCast(pCl.Clone(), IFields)
                    pFieldsExEdit = DirectCast(pFieldsEx, IFieldsEdit)
                End If

                'change shape field name to shape and rename long fields
                Dim pField1 As IField
                Dim pFE As IFieldEdit
                Dim sFName As String
                'n30a: dim lp & to i, per vb 4= too many active loops
                For i = 0 To pFieldsEx.FieldCount - 1
                    pField1 = pFieldsEx.Field(i)
                    ' The 10-character cut matches the dBASE field-name limit of shapefiles.
                    ' Example: "WATERSHED_AREA" is cut to "WATERSHED_" and, if that name was
                    ' already issued, becomes "WATERSHED0"; "A.B" becomes "A_B". Blob fields keep
                    ' their name and aren't recorded.
                    Select Case pField1.Type
                        Case esriFieldType.esriFieldTypeGeometry
                            CType(pField1, IFieldEdit).Name = ShapeFieldName
                        Case esriFieldType.esriFieldTypeBlob
                        Case Else
                            sFName = pField1.Name
                            Dim sShapeFName As String = sFName
                            ' Names of exactly 10 characters also go through getUniqueName, so
                            ' they are renamed if an earlier truncated name already took them.
                            If sFName.Length >= 10 Then sShapeFName = getUniqueName(htFieldNames, Replace(sFName.Substring(0, 10), ".", "_"))
                            ' Dots are replaced before the uniqueness check, so the check sees the
                            ' stored form; shorter names have their dots replaced here.
                            sShapeFName = Replace(sShapeFName, ".", "_")
                            CType(pField1, IFieldEdit).Name = sShapeFName
                            ' Records the original name with its shapefile name in htFieldNames.
                            ' getUniqueName tests candidates against this table's values.
                            HashtableAddValue(htFieldNames, sFName, sShapeFName, False)
                    End Select
                Next

                ' create new output featureclass
                pOutFC = pFWks.CreateFeatureClass(sOutFC, pFieldsEx, Nothing, Nothing, esriFeatureType.esriFTSimple, ShapeFieldName, "")

            Else
                ' An existing class is reused as is, and htFieldNames gets no entries for it.
                bExist = True
            End If
        Catch ex As Exception
            Write2Log(ex.ToString() + " in CopyFeatureClass2ShapeFile", False, -1, True, "", Nothing)
        End Try
        Return pOutFC
    End Function

    ''' <summary>
    ''' Returns sName when no value in htNames equals it. Otherwise it replaces the last character
    ''' with 0 to 9, then the last two with 10 to 99, and takes the first candidate not yet present
    ''' as a value. Example: with "STREAM_LEN" and "STREAM_LE0" taken, the result is "STREAM_LE1".
    ''' If all 100 candidates are taken, the last one tried, ending in 99, is returned. If htNames
    ''' is Nothing, the error is swallowed and Nothing comes back.
    ''' </summary>
    Public Shared Function getUniqueName(ByVal htNames As Hashtable, ByVal sName As String) As String
        Dim sUniqueName As String
        Try
            If Not htNames.ContainsValue(sName) Then
                sUniqueName = sName
                Return sUniqueName
            End If
            Dim sCurName As String = sName.Substring(0, sName.Length - 1)
            For i = 0 To 99
                ' From 10 on, two characters are dropped so the two-digit suffix keeps the name at
                ' its original length, e.g. "STREAM_L10".
                If i > 9 Then sCurName = sName.Substring(0, sName.Length - 2)

                sUniqueName = sCurName + CStr(i)
                If Not htNames.ContainsValue(sUniqueName) Then
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
        Return sUniqueName
    End Function

    ''' <summary>
    ''' Checks the network's simple junction, simple edge and complex edge classes, in that order,
    ''' for one whose FeatureClassID matches, and stops at the first match. Any error, such as a
    ''' Nothing network, gives False.
    ''' </summary>
    Public Shared Function IsInNetwork(pGeometricNetWork As IGeometricNetwork, lFeatureClassID As Long) As Boolean
        Dim bResult As Boolean = False

        Try
            Dim pEnumFeatureClass As IEnumFeatureClass = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTSimpleJunction)
            pEnumFeatureClass.Reset()
            Dim pFeatureClass As IFeatureClass = pEnumFeatureClass.Next
            Do Until pFeatureClass Is Nothing
                If pFeatureClass.FeatureClassID = lFeatureClassID Then
                    bResult = True
                    Exit Do
                End If
                pFeatureClass = pEnumFeatureClass.Next
            Loop
            If Not bResult Then
                pEnumFeatureClass = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTSimpleEdge)
                pEnumFeatureClass.Reset()
                pFeatureClass = pEnumFeatureClass.Next
                Do Until pFeatureClass Is Nothing
                    If pFeatureClass.FeatureClassID = lFeatureClassID Then
                        bResult = True
                        Exit Do
                    End If
                    pFeatureClass = pEnumFeatureClass.Next
                Loop
            End If
            If Not bResult Then
                pEnumFeatureClass = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTComplexEdge)
                pEnumFeatureClass.Reset()
                pFeatureClass = pEnumFeatureClass.Next
                Do Until pFeatureClass Is Nothing
                    If pFeatureClass.FeatureClassID = lFeatureClassID Then
                        bResult = True
                        Exit Do
                    End If
                    pFeatureClass = pEnumFeatureClass.Next
                Loop
            End If
        Catch ex As Exception
            bResult = False
        End Try
        Return bResult
    End Function


    ''' <summary>
    ''' Runs the same search as IsInNetwork but returns the matching class. When nothing matches,
    ''' the complex-edge loop ends with pFeatureClass at Nothing, which is returned; bResult only
    ''' decides whether the next class type is searched.
    ''' </summary>
    Public Shared Function GetNetworkFeatureClass(pGeometricNetWork As IGeometricNetwork, lFeatureClassID As Long) As IFeatureClass
        Dim bResult As Boolean = False
        Dim pFeatureClass As IFeatureClass
        Try
            Dim pEnumFeatureClass As IEnumFeatureClass = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTSimpleJunction)
            pEnumFeatureClass.Reset()
            pFeatureClass = pEnumFeatureClass.Next
            Do Until pFeatureClass Is Nothing
                If pFeatureClass.FeatureClassID = lFeatureClassID Then
                    bResult = True
                    Exit Do
                End If
                pFeatureClass = pEnumFeatureClass.Next
            Loop
            If Not bResult Then
                pEnumFeatureClass = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTSimpleEdge)
                pEnumFeatureClass.Reset()
                pFeatureClass = pEnumFeatureClass.Next
                Do Until pFeatureClass Is Nothing
                    If pFeatureClass.FeatureClassID = lFeatureClassID Then
                        bResult = True
                        Exit Do
                    End If
                    pFeatureClass = pEnumFeatureClass.Next
                Loop
            End If
            If Not bResult Then
                pEnumFeatureClass = pGeometricNetWork.ClassesByType(esriFeatureType.esriFTComplexEdge)
                pEnumFeatureClass.Reset()
                pFeatureClass = pEnumFeatureClass.Next
                Do Until pFeatureClass Is Nothing
                    If pFeatureClass.FeatureClassID = lFeatureClassID Then
                        bResult = True
                        Exit Do
                    End If
                    pFeatureClass = pEnumFeatureClass.Next
                Loop
            End If
        Catch ex As Exception
            pFeatureClass = Nothing
        End Try
        Return pFeatureClass
    End Function


    ''' <summary>
    ''' Measures how much of pPolygonFeature falls in each zone of pValueRaster, puts area and zone
    ''' value pairs into dAreas, and returns how many it added. It returns -1 when zonal statistics
    ''' fail, when the fallback finds NoData, or on any other error such as a Nothing dAreas, with
    ''' exMessage explaining the failure.
    ''' </summary>
    Public Shared Function GetIntersectAreas2(ByVal pPolygonFeature As IFeature, ByVal pValueRaster As IRaster, ByRef dAreas As dCollection, _
        dCellArea As Double, pWsHfc As IFeatureClass, Optional pWKSTmp As IWorkspace = Nothing, Optional ByRef exMessage As String = "", Optional ByVal sGeoTransformArea As String = "") As Long

        Dim pQueryFilter As IQueryFilter
        Dim pFeatureCLassDescriptor As IFeatureClassDescriptor
        Dim pConditionalOp As IConditionalOp
        Dim pTable As ITable
        Dim pCursor As ICursor
        Dim pZonalOP As IZonalOp

        Try
            ' Setting -1 first makes every Exit Function and caught exception below return -1.
            GetIntersectAreas2 = -1
            Dim pGeoDataset As IGeoDataset = pValueRaster
            Dim lCount As Long = 0
            pQueryFilter = New QueryFilterClass
            ' The descriptor exposes only this one polygon, selected by its OID, so the zonal
            ' table covers that feature alone.
            pQueryFilter.WhereClause = pPolygonFeature.Class.OIDFieldName & " = " & pPolygonFeature.OID
            pFeatureCLassDescriptor = New FeatureClassDescriptorClass
            pFeatureCLassDescriptor.Create(pWsHfc, pQueryFilter, pPolygonFeature.Class.OIDFieldName)
            pConditionalOp = New RasterConditionalOpClass()
            pZonalOP = New RasterZonalOpClass

            ' Intermediate output of the zonal operation is written to pWKSTmp.
            CType(pZonalOP, IRasterAnalysisEnvironment).OutWorkspace = pWKSTmp


            Try
                ' The raster is the zone input and the polygon the value input. Each row is
                ' therefore one raster zone, and its Count is the number of that zone's cells the
                ' polygon covers, with NoData ignored.
                pTable = pZonalOP.ZonalStatisticsAsTable(pGeoDataset, pFeatureCLassDescriptor, True)
            Catch colle As Exception
                exMessage = "ZonalStatistics on region raster failed. Check that the watershed covers at least one cell."
                Exit Function
            End Try

            Dim pRowBuf As IRow
            Try
                ' A failed search leaves pRowBuf Nothing, which sends control to the centroid
                ' fallback below.
                pCursor = pTable.Search(Nothing, False)
                pRowBuf = pCursor.NextRow
            Catch e As Exception
                exMessage = "pTable is nothing "
            End Try

            If Not pRowBuf Is Nothing Then
                Do Until pRowBuf Is Nothing
                    ' Area is cell count times dCellArea, stored against the row's zone value; for
                    ' example, 250 cells at 900 per cell give 225000.
                    dAreas.SetValue(CStr(pRowBuf.Value(pTable.FindField("Count")) * dCellArea), CStr(pRowBuf.Value(pTable.FindField("Value"))))
                    lCount = lCount + 1
                    pRowBuf = pCursor.NextRow
                Loop
            Else  ' when no cell center into polygon, can't get the value of polygon in zonal stats 
                Dim pPol As IGeometry = pPolygonFeature.ShapeCopy
                ' Projecting only when the spatial reference names differ puts the centroid in the
                ' raster's coordinates, and the area below is then measured in those units too.
                If Not pPolygonFeature.Shape.SpatialReference Is Nothing AndAlso Not pGeoDataset.SpatialReference Is Nothing AndAlso _
                    pPolygonFeature.Shape.SpatialReference.Name <> pGeoDataset.SpatialReference.Name Then
                    Dim sProjMessage As String = ""
                    pPol = GeometryHelper.projectGeo(pPolygonFeature.ShapeCopy, pGeoDataset.SpatialReference, sGeoTransformArea, sProjMessage)
                End If
                Dim pArea As IArea = pPol
                Dim pPoint = pArea.Centroid '  Using the point to retrieve the value of polygon.
                Dim pRasterLayer As New RasterLayer
                pRasterLayer.CreateFromRaster(pValueRaster)
                ' Identify returns the raster value under the centroid. Only a single result is
                ' used, so any other count adds nothing and the function returns 0.
                Dim pArray As esriSystem.IArray = DirectCast(pRasterLayer, IIdentify).Identify(pPoint)

                If Not pArray Is Nothing AndAlso pArray.Count = 1 Then
                    Dim pIdentifyObj As IRasterIdentifyObj = pArray.Element(0)
                    If Not pIdentifyObj Is Nothing Then
                        s = pIdentifyObj.MapTip

                        ' The MapTip text is the zone value as displayed. "NODATA", in any case or
                        ' with padding, means the centroid lies outside every zone.
                        If Trim(UCase(s)) = "NODATA" Then
                            exMessage = "NoData value found in the underlying region grid."
                            Exit Function
                        End If

                        ' Here the whole polygon's area goes to the one zone at its centroid.
                        dAreas.SetValue(CStr(pArea.Area), s)
                        lCount = lCount + 1
                    End If
                End If
            End If
            GetIntersectAreas2 = lCount
        Catch ex As Exception
            Write2Log(ex.ToString() + " in GetIntersectAreas2", False, -1, True, "", Nothing)
            exMessage = "GetIntersectAreas2 Error : " + ex.ToString
        Finally
            ' Each COM object is released explicitly, so cursors, tables and raster operators free
            ' their resources at once instead of waiting for garbage collection. The Nothing
            ' checks also cover exits taken before an object was created.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)

                pCursor = Nothing
            End If

            If Not pConditionalOp Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pConditionalOp)

                pConditionalOp = Nothing
            End If

            If Not pZonalOP Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pZonalOP)

                pZonalOP = Nothing
            End If

            If Not pFeatureCLassDescriptor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCLassDescriptor)

                pFeatureCLassDescriptor = Nothing
            End If
            If Not pQueryFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pQueryFilter)

                pQueryFilter = Nothing
            End If
            If Not pTable Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTable)

                pTable = Nothing
            End If
        End Try

    End Function


    ''' <summary>
    ''' Chooses a formatting style by valformat, trimmed and case-insensitive. Empty gives three
    ''' significant digits, "OSW" and "AK" pick the named rules, and anything else is used as a VB
    ''' Format pattern, so "0.00" turns 3.14159 into "3.14". The plain CStr result set first is what
    ''' is returned if formatting throws.
    ''' </summary>
    Public Shared Function FormatParamValue(ByVal val As Double, ByVal valformat As String) As String
        Try
            FormatParamValue = CStr(val)
            Select Case Trim(UCase(valformat))
                Case ""
                    FormatParamValue = CStr(ApHydroConfig.SignificantDigits(val, 3))
                Case "OSW"
                    FormatParamValue = ApHydroConfig.FormatNumberOSW(val)
                Case "AK"
                    FormatParamValue = ApHydroConfig.FormatNumberAK(val)
                Case Else
                    FormatParamValue = Format(val, valformat)
            End Select
        Catch
        End Try
    End Function
    ''' <summary>
    ''' AK style: below 10, two significant digits with one decimal place (3.456 to "3.5"). From 10
    ''' to under 100, three digits with one decimal (45.67 to "45.7"). From 100 to under 10000,
    ''' three digits (1234.5 to "1230"). From 10000 up, four digits (123456 to "123500"). Negative
    ''' values take the last branch with three digits.
    ''' </summary>
    Private Shared Function FormatNumberAK(ByVal value As Double) As String
        Dim sValue As String = CStr(value)

        Try
            If (0 <= value And value < 1) Then
                sValue = FormatNumber(SignificantDigits(value, 2), 1)
            ElseIf (1 <= value And value < 10) Then
                sValue = FormatNumber(SignificantDigits(value, 2), 1)
            ElseIf (10 <= value And value < 100) Then
                sValue = FormatNumber(SignificantDigits(value, 3), 1)  'xx.x
            ElseIf (100 <= value And value < 1000) Then
                sValue = CStr(SignificantDigits(value, 3))      'xxx
            ElseIf (1000 <= value And value < 10000) Then
                sValue = CStr(SignificantDigits(value, 3))
            ElseIf (10000 <= value And value < 100000) Then
                sValue = CStr(SignificantDigits(value, 4))
            ElseIf (value >= 100000) Then
                sValue = CStr(SignificantDigits((value), 4))
            Else
                sValue = CStr(SignificantDigits(value, 3))
            End If

        Catch
        End Try

        Return sValue
    End Function

    ''' <summary>
    ''' OSW style: below 10, three significant digits with two decimals (3.456 to "3.46"). From 10
    ''' to under 100, three digits with one decimal (45.67 to "45.7"). From 100 to under 1000, three
    ''' digits (456.7 to "457"). Above that, four, five or six digits by magnitude, so values under
    ''' 1000000 keep whole-number precision (12345.6 to "12346"). Negatives fall to the last branch
    ''' with three digits.
    ''' </summary>
    Private Shared Function FormatNumberOSW(ByVal value As Double) As String
        Dim dValue As Double = value
        Dim sValue As String = CStr(dValue)
        Try
            If (0 <= value And value < 1) Then
                dValue = SignificantDigits(value, 3)  'x.xx
                sValue = FormatNumber(dValue, 2)
            ElseIf (1 <= value And value < 10) Then
                dValue = SignificantDigits(value, 3)  'x.xx
                sValue = FormatNumber(dValue, 2)
            ElseIf (10 <= value And value < 100) Then
                dValue = SignificantDigits(value, 3)  'xx.x
                sValue = FormatNumber(dValue, 1)
            ElseIf (100 <= value And value < 1000) Then
                dValue = SignificantDigits(value, 3)  'xxx
                sValue = CStr(dValue)
            ElseIf (1000 <= value And value < 10000) Then
                dValue = SignificantDigits(value, 4)
                sValue = CStr(dValue)
            ElseIf (10000 <= value And value < 100000) Then
                dValue = SignificantDigits(value, 5)
                sValue = CStr(dValue)
            ElseIf (value >= 100000) Then
                dValue = SignificantDigits(value, 6)
                sValue = CStr(dValue)
            Else
                dValue = SignificantDigits(value, 3)
                sValue = CStr(dValue)
            End If
        Catch
        End Try
        Return sValue
    End Function

    ''' <summary>
    ''' Rounds val to the given count of significant digits by scaling its leading digit to just
    ''' left of the decimal point, rounding, and scaling back. Example: 1234.5 at 3 digits gives
    ''' expon 4 and pow 0.1, so 123.45 rounds to 123 and the result is 1230. 0.0456 at 2 digits
    ''' gives expon -1 and pow 1000, so 45.6 rounds to 46 and the result is 0.046.
    ''' </summary>
    Public Shared Function SignificantDigits(ByVal val As Double, ByVal digits As Long) As Double
        Dim pow As Double, expon As Long
        Dim negative As Boolean

        Try
            SignificantDigits = val
            ' Working on the magnitude lets Fix(x + 0.5) round halves away from zero for both
            ' signs; for example, -2.5 at 1 digit gives -3.
            If (val < 0) Then
                negative = True
                val = -val
            End If

            ' Floor rounds down, so 0.0456 gives -2 and 1234.5 gives 3. Adding 1 below makes
            ' expon the position of the leading digit, the count of integer digits for values of
            ' 1 and up.
            expon = CLng(Floor(Log10(val)))
            expon = expon + 1

            ' Zero reaches here with expon 2, because Log10 returns 1 for it, and still gives 0.
            pow = 10 ^ (digits - expon)
            val = val * pow
            val = Fix(val + 0.5)
            val = val / pow

            If (negative) Then val = -val

            SignificantDigits = val
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Computes the base-10 logarithm by change of base. Zero and negative inputs return 1 instead
    ''' of raising an error, which SignificantDigits relies on for zero.
    ''' </summary>
    Public Shared Function Log10(ByVal X As Double) As Double
        If X > 0 Then
            Log10 = Math.Log(X) / Math.Log(10)
        Else
            Log10 = 1
        End If
    End Function

    ''' <summary>
    ''' Finds the line feature in fcLine nearest to pPoint among those that meet a buffer of
    ''' nSearchDist around it. It returns that feature, with the distance in dAway and the nearest
    ''' point on the line in pClosestPoint. When no line meets the buffer, Nothing is returned and
    ''' dAway and pClosestPoint keep the values the caller passed.
    ''' </summary>
    Public Shared Function GetLinearReference(pPoint As IPoint, _
                                   fcLine As IFeatureClass, ByVal nSearchDist As Double, _
                                   ByRef dAway As Double, ByRef pClosestPoint As IPoint) As IFeature
        ' These start ticks are passed to each debug log entry below, which is written only when
        ' bit 0 of WebDebug is set.
        Dim lngt As Long = DateTime.Now.Ticks
        Dim pTopoOp As ITopologicalOperator
        Dim pPointGeo As IGeometry
        Dim pSpatialFilter As ISpatialFilter
        Dim pFeatCursor As IFeatureCursor
        Dim pLineFeat As IFeature
        Dim pCurve As ICurve
        Dim dFrom As Double
        Dim dDist As Double
        Dim bAsRatio As Boolean
        Dim dMinDist As Double
        Dim pMinLineFeature As IFeature
        Dim pOutPoint As IPoint

        Try
            ' Only X and Y are copied into a new point, which is then buffered; pPoint itself is
            ' used for the distance queries.
            pOutPoint = New ESRI.ArcGIS.Geometry.Point
            pOutPoint.X = pPoint.X
            pOutPoint.Y = pPoint.Y

            pTopoOp = pOutPoint
            pPointGeo = pTopoOp.Buffer(nSearchDist)


            pSpatialFilter = New SpatialFilter
            pSpatialFilter.Geometry = pPointGeo
            pSpatialFilter.GeometryField = fcLine.ShapeFieldName
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            dMinDist = Double.MaxValue
            pFeatCursor = fcLine.Search(pSpatialFilter, False)
            ' These two log entries bracket the first NextFeature call, so its timing shows in the
            ' log.
            If (ApConfigBasic.WebDebug And &H1) = &H1 Then Write2Log("GetLinearReference before next feature: ", False, lngt, True, "", Nothing)
            pLineFeat = pFeatCursor.NextFeature
            If (ApConfigBasic.WebDebug And &H1) = &H1 Then Write2Log("GetLinearReference after next feature: ", False, lngt, True, "", Nothing)

            Do Until pLineFeat Is Nothing
                pCurve = pLineFeat.Shape
                Dim pCPoint = New ESRI.ArcGIS.Geometry.Point
                ' No segment extension, so the closest point always lies on the line itself. dAway
                ' is set only when a closer feature is found, so it ends as the distance to the
                ' returned feature; the minimum is tracked in dMinDist.
                pCurve.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pCPoint, dFrom, dDist, bAsRatio)
                If dDist < dMinDist Then
                    dMinDist = dDist
                    dAway = dDist
                    pMinLineFeature = pLineFeat
                    pClosestPoint = pCPoint
                    ' A zero distance means the point lies on the line, so no other feature can be
                    ' closer.
                    If dMinDist = 0 Then Exit Do

                End If
                pLineFeat = pFeatCursor.NextFeature
            Loop

        Catch ex As Exception
            Write2Log("GetLinearReference: " & ex.ToString, True, -1, True, "", Nothing)
        Finally
            If pFeatCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If pSpatialFilter IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialFilter)
                pSpatialFilter = Nothing
            End If
            If pOutPoint IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pOutPoint)
                pOutPoint = Nothing
            End If

            If pTopoOp IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTopoOp)
                pTopoOp = Nothing
            End If

            If pPointGeo IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pPointGeo)
                pPointGeo = Nothing
            End If

            If pCurve IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCurve)
                pCurve = Nothing
            End If
            If (ApConfigBasic.WebDebug And &H1) = &H1 Then Write2Log("GetLinearReference: ", False, lngt, True, "", Nothing)
        End Try
        Return pMinLineFeature
    End Function
End Class
