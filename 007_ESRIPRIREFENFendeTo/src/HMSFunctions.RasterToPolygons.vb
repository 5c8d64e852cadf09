Imports System
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class HMSFunctions
    Inherits ApFunctions
    ''' <summary>
    ''' Caps the rename-and-retry loop in RasterToPolyFeatureClass. Because nn is checked before it
    ''' is incremented, up to 51 attempts are made.
    ''' </summary>
    Private Const K_MAXLoops As Integer = 50

    ''' <summary>
    ''' Returns Nothing when any step raises an error, because control falls through EH to End
    ''' Function. iPos records which step was reached.
    ''' </summary>
    Public Function DissolveFeaturesGP(ByVal pApp As IApplication, _
                                        ByVal sInputName As String, _
                                        ByVal sdissolveName As String, _
                                        ByVal pWSTemp As IWorkspace, _
                                        ByVal dissolveField As String, _
                                        ByRef sMsg As String) As IFeatureLayer
        'Purpose: Use GP to Dissolve Features
        'Inputs:    pApp - ArcMap Application object
        '           sInputName - Input feature dataset name
        '           sdissolveName - Name for the Output Dissolve feature
        '           pWSTemp - Temporary geodatabase
        '           dissolveField - Field to dissolve with
        '           sMsg - Resultant message
        'Outputs:   Returns a feature layer
        'Algorithm:
        'Steps:
        '   1. Setup GP functions and execute GP functions
        On Error GoTo EH
        Dim iPos As Long = 0
        sMsg = ""
        Dim pToolExtUID As New UID
        pToolExtUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

        iPos = 1
        Dim pArcTlBxExt As IArcToolboxExtension = pApp.FindExtensionByCLSID(pToolExtUID)
        iPos = 2
        Dim pArcTlBx As IArcToolbox = pArcTlBxExt.ArcToolbox

        iPos = 3
        ' Looks up the Dissolve tool by name, so the parameter slots below follow that tool's
        ' order: 0 input, 1 output, 2 dissolve field.
        Dim pGpTool As IGPTool = pArcTlBx.GetToolbyNameString("Dissolve_management")

        iPos = 4
        Dim pArrayArg As IArray = pGpTool.ParameterInfo
        Dim pParam As IGPParameter = pArrayArg.Element(0)
        Dim pParamEdit As IGPParameterEdit = pParam
        Dim pGPDataType As IGPDataType = pParam.DataType
        ' Both input and output are resolved as paths inside pWSTemp, so sInputName must already
        ' exist there.
        Dim pGpValue As IGPValue = pGPDataType.CreateValue(pWSTemp.PathName & "\" & sInputName)
        pParamEdit.Value = pGpValue

        pParam = pArrayArg.Element(1)
        pParamEdit = pParam
        pGPDataType = pParam.DataType
        pGpValue = pGPDataType.CreateValue(pWSTemp.PathName & "\" & sdissolveName)
        pParamEdit.Value = pGpValue

        pParam = pArrayArg.Element(2)
        pParamEdit = pParam
        pGPDataType = pParam.DataType
        pGpValue = pGPDataType.CreateValue(dissolveField)
        pParamEdit.Value = pGpValue

        iPos = 5
        ' Validation runs before Execute so that bad arguments stop here, before any output is
        ' written. Only the first message is checked.
        Dim pGpMsgs As IGPMessages = pGpTool.Validate(pArrayArg, True, Nothing)

        Dim pGpMsg As IGPMessage = pGpMsgs.GetMessage(0)
        If Not pGpMsg Is Nothing Then
            If pGpMsg.ErrorCode <> 0 Then
                sMsg = "Could not dissolve the Polygon: " & pGpMsg.Description & "."
                Exit Function
            End If
        End If

        iPos = 6
        ' After an execution error the message is set but the function goes on to open
        ' sdissolveName from pWSTemp.
        pGpTool.Execute(pArrayArg, Nothing, Nothing, pGpMsgs)
        iPos = 7
        pGpMsg = pGpMsgs.GetMessage(0)
        If Not pGpMsg Is Nothing Then
            If pGpMsg.ErrorCode <> 0 Then
                sMsg = "Could not dissolve the Polygon: " & pGpMsg.Description & "."
            End If
        End If

        iPos = 8
        Dim pUtils As ApUtilsGen = New ApUtilsGen
        Dim pGeodataset As IGeoDataset = pUtils.GetDatasetByName(0, "", "", sdissolveName, esriDatasetType.esriDTFeatureClass, pWSTemp)

        Dim pFeatLayer As IFeatureLayer = New FeatureLayerClass
        pFeatLayer.FeatureClass = pGeodataset
        pGpTool = Nothing

        Return pFeatLayer
EH:
    End Function

    ''' <summary>
    ''' Only the first legend group is changed. Its Visible flag controls whether the layer shows as
    ''' expanded in the table of contents. The layer must implement ILegendInfo.
    ''' </summary>
    Public Function ExpandLayer(ByVal layer As ILayer, ByVal isExpand As Boolean)
        'Purpose to expand layer in table of content after adding it to the map document
        'Algorithm:
        'Steps:
        '   1. Get LegendGroup from LayerInfo and set .Visible

        Dim pLegendInfo As ILegendInfo
        Dim pGroup As ILegendGroup

        pLegendInfo = layer
        pGroup = pLegendInfo.LegendGroup(0)
        pGroup.Visible = isExpand

    End Function

    ''' <summary>
    ''' Returns 0 on success, since Err.Number is 0 when control falls into EH without an error.
    ''' Returns 20003 when there is nothing to iterate, and the error number on failure. selectedAll
    ''' is only ever set to True here.
    ''' </summary>
    Public Function GetSelectionFeatureLayer(ByVal pFeatureLayer As IFeatureLayer, ByRef pFeatureCursor As IFeatureCursor, ByRef lSelCount As Long, Optional ByRef pSelectionSet As ISelectionSet = Nothing, Optional ByRef selectedAll As Boolean = False) As Long
        'Purpose: to provide a selection cursor for the feature layer, without the user selecting any features
        '         Modified from Style Manager of GX in implemention of TS0234
        'Inputs: pFeatureLayer - input feature layer
        'Outputs:
        '   pFeatureCursor
        '   lSelCount
        '   True if there were no selected feature and we selected all features. False, if user selected.

        On Error GoTo EH
        Dim pFeatureClass As IFeatureClass = pFeatureLayer.FeatureClass
        Dim pFeatureSelection As IFeatureSelection = pFeatureLayer
        pSelectionSet = pFeatureSelection.SelectionSet

        ' With no user selection, every feature is selected as an ID set held in the scratch
        ' workspace. The caller then always gets a cursor and the count of all rows.
        If pSelectionSet.Count = 0 Then 'if no features were selected
            Dim pFact As IScratchWorkspaceFactory
            pFact = New ScratchWorkspaceFactory
            Dim pWS As IWorkspace 'Sets the output path of featureclass
            pWS = pFact.DefaultScratchWorkspace
            pSelectionSet = pFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, pWS)
            pSelectionSet.Search(Nothing, False, pFeatureCursor)
            Dim pTable As ITable
            pTable = pFeatureClass
            lSelCount = pTable.RowCount(Nothing)
            selectedAll = True
        Else
            ' The cursor is non-recycling (False), so each fetched feature stays valid after the
            ' next NextFeature call.
            pSelectionSet.Search(Nothing, False, pFeatureCursor)
            lSelCount = pSelectionSet.Count
        End If

        If lSelCount = 0 Then
            ' This return happens before EH, so an empty layer reports 20003 rather than 0.
            Return 20003
        End If

EH:
        Return Err.Number

    End Function

    ''' <summary>
    ''' Returns Nothing if the filter or the search fails. The cursor is non-recycling, so the
    ''' caller may keep the features it reads.
    ''' </summary>
    Public Shared Function SpatialQuery(ByRef featureClass As IFeatureClass, ByRef geometry As IGeometry, ByVal SpatialRelation As esriSpatialRelEnum) As IFeatureCursor
        Dim pFeatureCursorSearch As IFeatureCursor
        Dim pFeatures As ISpatialFilter
        Try
            pFeatures = New SpatialFilterClass
            pFeatures.Geometry = geometry
            pFeatures.GeometryField = featureClass.ShapeFieldName

            pFeatures.SpatialRel = SpatialRelation

            pFeatureCursorSearch = featureClass.Search(CType(pFeatures, IQueryFilter), False)
            'no need to release pFeatureCursorSearch coz it will be referenced in the calling program
            Return pFeatureCursorSearch

        Catch ex As Exception

            Return Nothing

        Finally
            'clean up
            pFeatures = Nothing
        End Try

    End Function

    Public Shared Function SpatialQuery(ByRef featureClass As IFeatureClass, ByRef geometry As IGeometry, ByVal SpatialRelation As esriSpatialRelEnum, ByRef featureCount As Long) As IFeatureCursor
        Dim pFeatureCursorSearch As IFeatureCursor
        Dim pFeatures As ISpatialFilter
        Try
            pFeatures = New SpatialFilterClass
            pFeatures.Geometry = geometry
            pFeatures.GeometryField = featureClass.ShapeFieldName

            pFeatures.SpatialRel = SpatialRelation

            pFeatureCursorSearch = featureClass.Search(CType(pFeatures, IQueryFilter), False)
            ' The count is a second query with the same filter, independent of the returned
            ' cursor.
            featureCount = featureClass.FeatureCount(CType(pFeatures, IQueryFilter))
            'no need to release pFeatureCursorSearch coz it will be referenced in the calling program
            Return pFeatureCursorSearch

        Catch ex As Exception

            Return Nothing

        Finally
            'clean up
            pFeatures = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns one polygon per raster value, keyed by that value. Keys are Long from the value
    ''' field, or 0 when every shape is merged into one.
    ''' </summary>
    Public Shared Function RasterToPolyShapes(ByVal pRasterPoly As IRaster, _
                ByVal pWorkspace As IWorkspace, _
                ByRef sName As String, _
                ByVal weeding As Boolean) As Hashtable

        Dim pPolyFeatureClass As IFeatureClass
        Dim pPolyFeatureCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pPolyFieldIndex As Long
        Dim pPolyField As IField

        Try
            pPolyFeatureClass = RasterToPolyFeatureClass(pRasterPoly, pWorkspace, sName, weeding)
            pPolyFeatureCursor = pPolyFeatureClass.Search(Nothing, False)
            pFeature = pPolyFeatureCursor.NextFeature

            If Not pFeature Is Nothing Then
                ' Field 3 is used as the value field when present, otherwise field 0. If no
                ' feature is found, the index stays 0 and the table comes back empty.
                If pFeature.Fields.Field(3) Is Nothing Then
                    pPolyFieldIndex = 0
                    pPolyField = pFeature.Fields.Field(pPolyFieldIndex)
                Else
                    pPolyFieldIndex = 3
                    pPolyField = pFeature.Fields.Field(pPolyFieldIndex)
                End If
            End If
        Catch ex As Exception
            ' A failure while finding the field switches to unioning every feature into key 0.
            pPolyFieldIndex = -1
        End Try

        Dim pHashTable As Hashtable
        Dim pPoly As IPolygon
        Dim pPolyIndex As Long
        Dim pTopoOp As ITopologicalOperator
        Dim pPolyFeatureCursor2 As IFeatureCursor
        Dim pFeature2 As IFeature
        Dim pQueryFilter As IQueryFilter
        Dim sWhere As String

        Try
            pHashTable = New Hashtable

            If pPolyFieldIndex < 0 Then  'Take all features, do regular cursor union
                While Not pFeature Is Nothing
                    If pPoly Is Nothing Then
                        ' ShapeCopy is required, because the source feature class is deleted in
                        ' Finally and the stored polygons must outlive it.
                        pPoly = pFeature.ShapeCopy
                    Else
                        pTopoOp = pFeature.ShapeCopy
                        pPoly = pTopoOp.Union(pPoly)
                    End If
                    pFeature = pPolyFeatureCursor.NextFeature
                End While

                pHashTable.Add(0, pPoly)
            Else
                While Not pFeature Is Nothing  'Iterate through first features to determine each poly feature
                    pPolyIndex = pFeature.Value(pPolyFieldIndex)
                    ' Hashtable.Item returns Nothing for a missing key. Each value is therefore
                    ' built only once, on its first feature, and later features with that value
                    ' are skipped.
                    pPoly = pHashTable.Item(pPolyIndex)

                    If pPoly Is Nothing Then  'Get all features with same polyindex/polyvalue, union each to build poly 
                        pPoly = pFeature.ShapeCopy
                        ' The value is numeric, so it is written into the where clause without
                        ' quotes. The second search also returns the first feature, so it is
                        ' unioned with itself.
                        sWhere = pPolyField.Name & "=" & CStr(pPolyIndex)
                        pQueryFilter = New QueryFilter
                        pQueryFilter.WhereClause = sWhere
                        pPolyFeatureCursor2 = pPolyFeatureClass.Search(pQueryFilter, False)

                        pFeature2 = pPolyFeatureCursor2.NextFeature
                        While Not pFeature2 Is Nothing
                            pTopoOp = pFeature2.ShapeCopy
                            pPoly = pTopoOp.Union(pPoly)
                            pFeature2 = pPolyFeatureCursor2.NextFeature
                        End While
                        Marshal.ReleaseComObject(pPolyFeatureCursor2)
                        pPolyFeatureCursor2 = Nothing

                        pHashTable.Add(pPolyIndex, pPoly)
                    End If
                    pFeature = pPolyFeatureCursor.NextFeature
                End While
            End If

        Catch ex As Exception
            pHashTable = Nothing

        Finally
            If Not pQueryFilter Is Nothing Then
                Marshal.ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If

            If Not pFeature Is Nothing Then
                Marshal.ReleaseComObject(pFeature)
                pFeature = Nothing
            End If

            If Not pPolyFeatureCursor Is Nothing Then Marshal.ReleaseComObject(pPolyFeatureCursor)
            If Not pPolyFeatureCursor2 Is Nothing Then Marshal.ReleaseComObject(pPolyFeatureCursor2)
            pPolyFeatureCursor = Nothing
            pPoly = Nothing
            pTopoOp = Nothing
            pPolyField = Nothing
            pFeature2 = Nothing
            pPolyFeatureCursor2 = Nothing

            'Delete the temporary polygon feature class
            Dim pDataset As IDataset = pPolyFeatureClass
            ' The temporary class is deleted even when building the table failed.
            Try
                If pDataset.CanDelete Then
                    pDataset.Delete()
                End If

                Marshal.ReleaseComObject(pPolyFeatureClass)
                pPolyFeatureClass = Nothing
            Catch ex As Exception

            End Try
        End Try

        Return pHashTable
    End Function

    ''' <summary>
    ''' Unions all zones into one polygon. With more than one zone, PolyID is just the key
    ''' enumerated last, and Hashtable order is not defined. Returns Nothing and PolyID -1 on
    ''' failure.
    ''' </summary>
    Public Shared Function RasterToPolyShape(ByVal pRasterPoly As IRaster, _
                                            ByVal pWorkspace As IWorkspace, _
                                            ByRef sName As String, _
                                            ByVal weeding As Boolean, _
                                            ByRef PolyID As Long) As IPolygon
        Dim pHashTable As Hashtable
        Dim pEnumer As IDictionaryEnumerator
        Try
            pHashTable = RasterToPolyShapes(pRasterPoly, pWorkspace, sName, weeding)
            pEnumer = pHashTable.GetEnumerator
            Dim pPoly As IPolygon

            While pEnumer.MoveNext
                PolyID = CType(pEnumer.Key, Long)
                Dim pPolyAdd As IPolygon = CType(pEnumer.Value, IPolygon)
                If pPoly Is Nothing Then
                    pPoly = pPolyAdd
                Else
                    Dim pTopoOp As ITopologicalOperator = pPolyAdd
                    pPoly = CType(pTopoOp.Union(pPoly), IPolygon)
                End If
            End While
            Return pPoly
        Catch ex As Exception
            PolyID = -1
            Return Nothing

        Finally
            pEnumer = Nothing
            pHashTable = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts raster zones to polygons named sName in pWorkspace. An existing class of that name
    ''' is deleted first. If it cannot be deleted, the loop counter is appended and the check
    ''' repeats, so the suffixes build up: "ws" becomes "ws1", then "ws12", then "ws123".
    ''' </summary>
    Public Shared Function RasterToPolyFeatureClass(ByVal pRasterPoly As IRaster, _
            ByVal pWorkspace As IWorkspace, _
            ByVal sName As String, _
            ByVal weeding As Boolean) As IFeatureClass

        'Create the output geoprocessed poly feature class to write to
        Dim pDataset As IDataset
        Dim bExp, bRev As Boolean
        Dim pGeoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

        ' The geoprocessor's current settings are kept here and put back in Finally after being
        ' overridden for this run.
        bExp = pGeoProcessor.AddOutputsToMap
        Dim pGpUtil As IGPUtilities2
        bRev = pGeoProcessor.OverwriteOutput
        pGpUtil = New GPUtilities

        Dim pFeatureWorkspace As IFeatureWorkspace
        pFeatureWorkspace = pWorkspace
        Dim bLoop As Boolean = True
        Dim nn As Integer = 0

        While bLoop And nn <= K_MAXLoops
            nn = nn + 1
            Try
                pDataset = pFeatureWorkspace.OpenFeatureClass(sName)
            Catch ex As Exception
                pDataset = Nothing
            End Try

            If Not pDataset Is Nothing Then
                If pDataset.CanDelete Then
                    Try
                        pDataset.Delete()
                        bLoop = False
                        pDataset = Nothing
                    Catch ex As Exception
                        sName = sName + CStr(nn)
                        pDataset = Nothing
                    End Try
                Else
                    sName = sName + CStr(nn)
                End If
            Else
                bLoop = False
            End If
        End While

        Try

            Dim pArgArray As IVariantArray
            pArgArray = New VarArray
            pArgArray.Add(pRasterPoly)
            pArgArray.Add(pWorkspace.PathName & "\" & sName)
            ' Arguments follow RasterToPolygon's order: input raster, output path, simplify
            ' option, value field. NO_SIMPLIFY keeps the boundaries on cell edges.
            pArgArray.Add("NO_SIMPLIFY")
            pArgArray.Add("VALUE")
            pGeoProcessor.OverwriteOutput = True
            pGeoProcessor.AddOutputsToMap = False

            pGeoProcessor.Execute("RasterToPolygon_conversion", pArgArray, Nothing)

            ' In a folder workspace the output is a shapefile, so its location needs the .shp
            ' extension.
            If pWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                pDataset = pGpUtil.OpenDatasetFromLocation(pWorkspace.PathName & "\" & sName & ".shp")
            Else
                pDataset = pGpUtil.OpenDatasetFromLocation(pWorkspace.PathName & "\" & sName)
            End If

        Catch ex As Exception

        Finally
            If Not pFeatureWorkspace Is Nothing Then
                pFeatureWorkspace = Nothing
            End If
            If Not pGeoProcessor Is Nothing Then
                pGeoProcessor.AddOutputsToMap = bExp
                pGeoProcessor.OverwriteOutput = bRev
            End If

        End Try

        Return CType(pDataset, IFeatureClass)

    End Function

    ''' <summary>
    ''' Moves a point to the centre of the cell it falls in, counting rows up from YMin. For
    ''' example, XMin 100, cell width 30, X 170: Fix(70/30) = 2, giving 100 + 2.5 * 30 = 175.
    ''' Returns Nothing on error.
    ''' </summary>
    Private Function SnapToCellCenter(ByVal pPoint As IPoint, _
                ByVal pRaster As IRaster) As IPoint
        Dim pGeodataset As IGeoDataset
        Dim pRasterProps As IRasterProps
        Try
            pGeodataset = pRaster
            pRasterProps = pRaster
            Dim CellW As Double = pRasterProps.MeanCellSize.X
            Dim CellH As Double = pRasterProps.MeanCellSize.Y
            Dim pEnv As IEnvelope = pGeodataset.Extent
            Dim X1 As Double = pEnv.XMin
            Dim Y1 As Double = pEnv.YMin

            ' Fix truncates toward zero, so a point up to one cell left of or below the extent
            ' still maps to column or row 0.
            Dim iX As Long = Fix((pPoint.X - X1) / CellW)
            Dim iY As Long = Fix((pPoint.Y - Y1) / CellH)
            Dim Xnew As Double = X1 + (iX + 0.5) * CellW
            Dim Ynew As Double = Y1 + (iY + 0.5) * CellH

            Dim pPoly As IPoint = New PointClass
            pPoly.X = Xnew
            pPoly.Y = Ynew

            Return pPoly
        Catch ex As Exception

        Finally
            pGeodataset = Nothing
            pRasterProps = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Averages the X and Y cell sizes, for example 30 and 20 give 25. Returns 0 on failure.
    ''' </summary>
    Public Shared Function GetMeanCellSize(ByVal pRaster As IRaster) As Double
        Dim pRasterProps As IRasterProps
        Try
            pRasterProps = pRaster
            Return (pRasterProps.MeanCellSize.X + pRasterProps.MeanCellSize.Y) / 2
        Catch ex As Exception
            Return 0
        Finally
            pRasterProps = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns nMissing on any failure, including an empty result or a Null value. Any nOpType
    ''' other than 2 or 3 gives MAX.
    ''' </summary>
    Public Shared Function GetTableStat(ByVal pTable As ITable, _
                    ByVal sFields As String, _
                    ByVal nMissing As Integer, _
                    ByVal nOpType As Integer, _
                    ByVal sWhere As String) As Double
        'Purpose: Get either MAX, MIN, or AVG Statistic for a set of field input
        'Note: the sFields can be multiple fields, nOpType: 1 for MAX, 2 for MIN, 3 for AVERAGE
        'Algorithm:
        'Steps:
        '   1. Loop through all the fields using the sOpType to create input for a SQL string
        '   2. Obtain the result by running an QueryDef Statement using the SQL just defined

        Dim pQueryDef As IQueryDef
        Dim pCursor As ICursor
        Dim pDataset As IDataset
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim sOpType As String
        Dim nn, nFieldCount As Integer
        Dim valArray() As String
        Dim pRow As IRow
        Dim dbSum As Double
        Dim dbOutput As Double

        Try
            Select Case nOpType
                Case 1  'Maximum
                    sOpType = "MAX"
                Case 2  'Minimum
                    sOpType = "MIN"
                Case 3  'Average
                    sOpType = "AVG"
                Case Else  'Maximum by default
                    sOpType = "MAX"
            End Select

            ' Fields "A,B" with AVG become "AVG(A),AVG(B)" in one query row.
            valArray = Split(sFields, ",", -1, CompareMethod.Text)
            nFieldCount = UBound(valArray)
            For nn = 0 To nFieldCount
                If nn = 0 Then
                    sFields = sOpType & "(" & valArray(nn) & ")"
                Else
                    sFields = sFields & "," & sOpType & "(" & valArray(nn) & ")"
                End If
            Next

            pDataset = pTable  'Setup the querydef
            pFeatureWorkspace = pDataset.Workspace
            pQueryDef = pFeatureWorkspace.CreateQueryDef

            With pQueryDef
                .Tables = pDataset.Name
                .SubFields = sFields
                If sWhere <> "" Then .WhereClause = sWhere
            End With

            pCursor = pQueryDef.Evaluate  'Get the row results
            pRow = pCursor.NextRow

            ' With MIN or MAX, the result is the extreme across the per-field extremes.
            If sOpType = "MIN" Or sOpType = "MAX" Then
                For nn = 0 To nFieldCount
                    If nn = 0 Then  'Initial value
                        dbOutput = pRow.Value(nn)
                    Else
                        If sOpType = "MIN" Then
                            dbOutput = System.Math.Min(dbOutput, CDbl(pRow.Value(nn)))
                        Else
                            dbOutput = System.Math.Max(dbOutput, CDbl(pRow.Value(nn)))
                        End If
                    End If
                Next
            Else 'Average, find sum total and number of field values (denominator = nFieldCount+1)
                For nn = 0 To nFieldCount
                    dbOutput = pRow.Value(nn)
                    If nn = 0 Then
                        dbSum = dbOutput
                    Else
                        dbSum = dbSum + dbOutput
                    End If
                Next
                ' This is an unweighted mean of the per-field averages. For example, AVG(A)=4 and
                ' AVG(B)=10 give 7, whatever the row counts.
                dbOutput = dbSum / (nFieldCount + 1)
            End If

            Return dbOutput

        Catch ex As Exception
            Return nMissing

        Finally
            If Not pQueryDef Is Nothing Then Marshal.ReleaseComObject(pQueryDef)
            If Not pCursor Is Nothing Then Marshal.ReleaseComObject(pCursor)
            If Not pRow Is Nothing Then Marshal.ReleaseComObject(pRow)
            pQueryDef = Nothing
            pDataset = Nothing
            pFeatureWorkspace = Nothing
            pCursor = Nothing
            pRow = Nothing
        End Try

    End Function

    ''' <summary>
    ''' The result is the first row after sorting, so ascending False gives the maximum. Null or
    ''' non-numeric values give -9999. An empty table or an error returns Nothing.
    ''' </summary>
    Public Shared Function SortValue(ByVal table As ITable, ByVal fieldName As String, ByVal ascending As Boolean, ByVal queryFilter As IQueryFilter)
        'PURPOSE:  Find maximum or minimum of a field (Note: needs references to esriGeodatabase
        'INPUTS:   TABLE       IN - Table  to process
        '          FIELDNAME   IN - Name of field to find max or min 
        'RETURNS:  Maximum or minimum value of the field
        'WARNINGS: Function returns 'Nothing' if there is an error.
        'ALGORITHM:
        'STEPS: 
        '   1. Make table sort object
        '   2. Make cursor of sorted table 
        '          (use querfilter to select subset for cursor)
        '   3. Use cursor to get max or min value
        '   4. Return value

        Dim tabsort As ITableSort
        Dim cursor As ICursor

        Try
            tabsort = New TableSort      'Create table sort object
            With tabsort
                .Fields = fieldName
                .Ascending(fieldName) = ascending
                .QueryFilter = queryFilter
                .Table = table
            End With
            tabsort.Sort(Nothing)        'Sort the table
            cursor = tabsort.Rows      'Get cursor of sorted table
            Dim row As IRow = cursor.NextRow      'Get row from cursor
            Dim iField As Long = table.FindField(fieldName)
            Dim pval As Object = row.Value(iField)    'Get max or min value

            If pval Is Nothing Then
                pval = -9999
            Else
                If Not IsNumeric(pval) Then
                    pval = -9999
                End If
            End If

            Return pval            'Return value
        Catch ex As Exception
        Finally
            If Not cursor Is Nothing Then Marshal.ReleaseComObject(cursor)
            cursor = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns one more than the larger of the two field maxima. For example, from-max 12 and
    ''' to-max 15 give 16. Returns nMissing + 1 if a conversion fails.
    ''' </summary>
    Public Shared Function GetNextNodeID(ByVal pTable As ITable, _
                                        ByVal FromNodeField As String, _
                                        ByVal ToNodeField As String, _
                                        ByVal nMissing As Integer) As Integer
        'Add one to the higher number between the from and to nodes to get the next node
        'This might not get the absolute maximum but it will get a unique number
        'You need this over looping through each feature (in case there's only one) to get the
        'total number of nodes without labeling them and creating extra junk in the geodatabase
        'Inputs:    pTable - input table
        '           FromNodeField - field with from node numbers
        '           ToNodeField - field with to node numbers
        Try
            ' If SortValue returns Nothing, it converts to 0. If it returns -9999, that value
            ' takes part in the comparison as it is.
            Dim MaxFromNode As Integer = SortValue(pTable, FromNodeField, False, Nothing)
            Dim MaxToNode As Integer = SortValue(pTable, ToNodeField, False, Nothing)
            If MaxFromNode > MaxToNode Then
                Return MaxFromNode + 1
            Else
                Return MaxToNode + 1
            End If
        Catch ex As Exception
            Return nMissing + 1
        Finally
        End Try
    End Function
End Class
