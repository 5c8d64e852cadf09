' Copies attribute values from every polygon in an input feature layer that intersects a given
' point feature into an output table or feature layer, and stamps each new record with the point's
' HydroID. Evaluate first checks the layer configuration and resolves the input and output layers
' by tag name. It then pairs input field indexes with output field indexes by matching tags,
' deletes earlier records for the same HydroID, and writes one record per intersecting polygon.
' Messages accumulate in the supporting collection's "MSG" entry, which is written back on every
' exit; the return value is 0 on success and 1 on any failure.
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApHydro

Imports atcUtility
Imports ESRI.PRIREFEN.ApFramework.clsApFrameworkGlobal


''' <summary>
''' Registers the class for COM using the three GUID constants declared below, under a fixed ProgId.
''' </summary>
<ComClass(GetMultiPolyFieldPointOp.ClassId, GetMultiPolyFieldPointOp.InterfaceId, GetMultiPolyFieldPointOp.EventsId)> _
<ProgId("ESRI.PRIREFEN.WSHPTools.GetMultiPolyFieldPointOp")> _
Public Class GetMultiPolyFieldPointOp
    Implements IWSHParamOp
    ''' <summary>
    ''' Reassigned from the "PROGMGR" entry on every Evaluate call, so it holds whichever manager
    ''' the most recent caller supplied.
    ''' </summary>
    Private pApProgMgr As ApProgworkMgr

    ''' <summary>
    ''' dSupportingData is required: "MSG", "PROGMGR" and "PFEATURE" are read from it without any
    ''' check, and "MSG" is written back in the Finally block. pRaster, pZonalRaster, pPolygon and
    ''' messages are not used.
    ''' </summary>
    Public Function Evaluate(ByRef pApField As ApField, ByRef pRaster As IRaster, Optional ByRef pZonalRaster As IRaster = Nothing, Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing, Optional ByRef messages As IGPMessages = Nothing) As Short Implements IWSHParamOp.Evaluate
        Dim pNewErrMessage As String
        ' intErrLocator records how far execution got and is reported in exception messages;
        ' intErrFlag marks configuration failures that leave through Exit Try without an
        ' exception.
        Dim intErrLocator, pIntErrState, intErrFlag As Short
        Dim pFeatCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pFeatClsFromLayer, pFeatClsToLayer As IFeatureClass
        Dim pApLayers As ApLayers
        Dim pApOutLayer, pApInLayer As ApLayer

        Try
            Dim pLayer As IFeatureLayer
            Dim pTable As ITable
            Dim pIG As IPoint
            Dim pQFilt As IQueryFilter
            Dim pFieldIndex, pOutFieldIndex As Short
            Dim strOutLayerTagName, pLayerTagName As String
            Dim isOutTable As Boolean = False
            Dim pCollectFields As dCollection
            Dim pFeatFrom, pNewFeature As IFeature
            Dim isOutGeoDiff As Boolean
            Dim pSourceSpatRef, pInputSpatRef, pOutputSpatRef As ISpatialReference
            Dim iOutFeatOID As Short
            Dim pNewRow As IRow
            Dim pInDSet, pOutDSet As IGeoDataset

            intErrLocator = 0
            pApLayers = pApField.ApLayers
            intErrLocator = 1
            pIntErrState = 0
            intErrFlag = 0
            ' New text is appended to any message already passed in, so earlier steps' messages
            ' are kept.
            pNewErrMessage = dSupportingData.GetValueString("MSG", "")
            pApProgMgr = dSupportingData.GetValue("PROGMGR")
            Dim pApUtils = pApProgMgr.pUtils
            intErrLocator = 3

            ' Accepts exactly two layers, or three when one of them is tagged RelatedParams. For
            ' example, three layers with no RelatedParams tag fail here.
            If pApField.ApLayers.Count <> 2 AndAlso Not (pApField.ApLayers.Count = 3 And Not pApField.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing) Then
                intErrFlag = 1
                pNewErrMessage = pNewErrMessage + vbCrLf + "2 layers are needed to get the values from a field in multiple underlying polygons."
                Exit Try
            End If

            Dim strInputLayerTagName As String = ""

            ' The RelatedParams layer is skipped, with the comparison trimmed and
            ' case-insensitive. A feature layer marked ForInput becomes the input; any other
            ' feature layer or any table layer becomes the output. If several layers qualify, the
            ' last one seen wins.
            For Each pApLayer As ApLayer In pApField.ApLayers.Values
                pLayerTagName = pApLayer.TagName
                If Not Trim(UCase(pLayerTagName)) = Trim(UCase("RelatedParams")) Then
                    If pApLayer.LayerType = ApLayer.ApLayerType.FeatureLayer Then
                        If pApLayer.ForInput Then
                            strInputLayerTagName = pLayerTagName
                        Else
                            strOutLayerTagName = pLayerTagName
                        End If

                    ElseIf pApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                        strOutLayerTagName = pLayerTagName
                        isOutTable = True
                    End If
                End If
            Next

            If strInputLayerTagName = "" Then
                intErrFlag = 1
                pNewErrMessage = pNewErrMessage & vbCrLf & "1 input layer is needed for the input polygon."
                Exit Try
            End If

            ' strOutLayerTagName is never initialised, so it stays Nothing when no output layer
            ' was found; VB's = treats Nothing as equal to "", so that case is caught here too.
            If strOutLayerTagName = "" Then
                intErrFlag = 1
                pNewErrMessage = pNewErrMessage & vbCrLf & "1 output table or layer is needed to store the output data."
                Exit Try
            End If

            pApInLayer = pApLayers.GetApLayerByTagName(strInputLayerTagName)

            If pApInLayer Is Nothing Then
                intErrFlag = 1
                pNewErrMessage = pNewErrMessage & vbCrLf & "Input Polygon Layer is not defined in the XML."
                Exit Try
            End If

            intErrLocator = 4
            ' The input layer must be a feature layer. Its field indexes are refreshed against the
            ' current feature class before any lookups are made.
            pLayer = CType(pApInLayer.pLayer, IFeatureLayer)

            intErrLocator = 41
            pFeatClsFromLayer = pLayer.FeatureClass

            intErrLocator = 42
            pApInLayer.Fields.UpdateFieldsIndex(pFeatClsFromLayer)

            intErrLocator = 43

            intErrLocator = 44

            intErrLocator = 45
            pApOutLayer = pApLayers.GetApLayerByTagName(strOutLayerTagName)

            If pApOutLayer Is Nothing Then
                intErrFlag = 1
                pNewErrMessage = pNewErrMessage & vbCrLf & "Output table/layer is not defined in the XML."
                Exit Try
            End If

            intErrLocator = 46
            ' A table output is used directly. A feature-layer output is also cast to ITable, so
            ' the later delete and field lookups work for both. pFeatClsToLayer stays Nothing for
            ' table output.
            If isOutTable Then
                pTable = pApOutLayer.pTable
                intErrLocator = 47
                pApOutLayer.Fields.UpdateFieldsIndex(pTable)
                intErrLocator = 48
            Else
                Dim pFeatLayer As IFeatureLayer
                pFeatLayer = pApOutLayer.pLayer
                intErrLocator = 49
                pFeatClsToLayer = pFeatLayer.FeatureClass

                intErrLocator = 50
                pApOutLayer.Fields.UpdateFieldsIndex(pFeatClsToLayer)

                intErrLocator = 501
                pTable = CType(pFeatClsToLayer, ITable)
            End If


            ' As read back in the copy loops, each key is a field index in the input feature class
            ' and its value is the matching field index in the output table.
            pCollectFields = New dCollection

            Dim strOutFieldName, pOutTagName As String
            Dim pApOutField2 As ApField

            For Each pInApField As ApField In pApInLayer.Fields.Values
                strOutFieldName = pInApField.Name
                pOutTagName = pInApField.TagName
                ' Here pOutFieldIndex holds an index in the input class. The field is looked up by
                ' Name first and by AliasName if the name is not found.
                pOutFieldIndex = CShort(pFeatClsFromLayer.Fields.FindField(strOutFieldName))
                If pOutFieldIndex < 0 Then
                    strOutFieldName = pInApField.AliasName
                    pOutFieldIndex = CShort(pFeatClsFromLayer.Fields.FindField(strOutFieldName))
                End If

                ' HYDROID and FEATUREID tags are excluded from copying, so the ID column is
                ' written only from the point's HydroID.
                If pOutFieldIndex > -1 AndAlso (Trim(UCase(pOutTagName)) <> "HYDROID" And Trim(UCase(pOutTagName)) <> "FEATUREID") Then
                    pApOutField2 = pApOutLayer.Fields.GetApFieldByTagName(pOutTagName)
                    If Not pApOutField2 Is Nothing Then
                        pFieldIndex = CShort(pTable.FindField(pApOutField2.Name))
                        If pFieldIndex < 0 Then
                            pFieldIndex = CShort(pTable.FindField(pApOutField2.AliasName))
                        End If
                        If pFieldIndex > -1 Then
                            pCollectFields.Add(CStr(pFieldIndex), CStr(pOutFieldIndex))
                        End If
                    End If
                End If
            Next

            Dim pPFeature As IFeature
            Dim iRow As Integer

            ' The point feature whose location selects the polygons.
            pPFeature = dSupportingData.GetValue("PFEATURE")

            'clean existing records in output table.
            intErrLocator = 502

            ' The point must have a populated HydroID field. Its value becomes iRow, which is used
            ' both to delete old records and to stamp new ones.
            iOutFeatOID = CShort(pPFeature.Fields.FindField("HydroID"))
            If iOutFeatOID > -1 Then
                If Not IsDBNull(pPFeature.Value(iOutFeatOID)) Then
                    iRow = CInt(pPFeature.Value(iOutFeatOID))
                Else
                    intErrFlag = 1
                    pNewErrMessage = pNewErrMessage + vbCrLf + "HydroID field is not populated for point feature with OID= " & pPFeature.OID & "."
                    Exit Try
                End If
            Else
                intErrFlag = 1
                pNewErrMessage = pNewErrMessage + vbCrLf + "HydroID field not found in input point feature class."
                Exit Try
            End If

            ' The ID field is looked up under both the upper-case and mixed-case tag spellings.
            Dim pApFieldID As ApField = pApOutLayer.Fields.GetApFieldByTagName("FEATUREID")
            If pApFieldID Is Nothing Then pApFieldID = pApOutLayer.Fields.GetApFieldByTagName("FeatureID")
            Dim strOutFieldID2 As String = ""
            Dim pOutFieldID2 As Integer

            If pApFieldID Is Nothing Then
                intErrFlag = 1
                pNewErrMessage = pNewErrMessage + vbCrLf + "A field tagged with FEATUREID must be defined in the output layer/table."
                Exit Try
            End If

            If Not pApFieldID Is Nothing Then
                strOutFieldID2 = pApFieldID.Name
                pOutFieldID2 = pTable.FindField(strOutFieldID2)
                If pOutFieldID2 < 0 Then
                    strOutFieldID2 = pApFieldID.AliasName
                    pOutFieldID2 = pTable.FindField(strOutFieldID2)
                End If
            End If

            ' A configured FEATUREID field that matches neither the name nor the alias of an
            ' output column fails here.
            If pOutFieldID2 < 0 Then
                intErrFlag = 1
                pNewErrMessage = pNewErrMessage + vbCrLf + "The field " & pApFieldID.Name & " is missing in the output layer/table " & pApOutLayer.Name & "."
                Exit Try
            End If

            intErrLocator = 503
            pQFilt = New QueryFilter

            intErrLocator = 504
            ' For HydroID 1234 this gives "<idfield> = 1234". The value is not quoted, so the ID
            ' column must be numeric.
            pQFilt.WhereClause = strOutFieldID2 & " = " & Int(iRow)

            intErrLocator = 505
            ' Removing this point's earlier records first means a rerun replaces the records
            ' rather than duplicating them. The delete happens even if no polygon is found later.
            pTable.DeleteSearchedRows(pQFilt)


            intErrLocator = 51
            ' ShapeCopy is used so that projecting the point does not change the geometry held by
            ' the source feature.
            pIG = CType(pPFeature.ShapeCopy, IPoint)

            'Check the spatial reference of the from and to layers.
            pInDSet = CType(pFeatClsFromLayer, IGeoDataset)
            ' With table output pFeatClsToLayer is Nothing, so pOutputSpatRef stays Nothing and
            ' isOutGeoDiff stays False.
            pOutDSet = CType(pFeatClsToLayer, IGeoDataset)
            pInputSpatRef = pIG.SpatialReference
            pSourceSpatRef = pInDSet.SpatialReference
            If Not pOutDSet Is Nothing Then
                pOutputSpatRef = pOutDSet.SpatialReference
            End If
            ' Spatial references are compared only by Name. The point is projected into the input
            ' class's reference so the intersect test uses matching coordinates.
            If Not pInputSpatRef Is Nothing And Not pSourceSpatRef Is Nothing Then
                If pSourceSpatRef.Name <> pInputSpatRef.Name Then
                    pIG.Project(pSourceSpatRef)
                End If
            End If

            If Not pSourceSpatRef Is Nothing And Not pOutputSpatRef Is Nothing Then
                If pSourceSpatRef.Name <> pOutputSpatRef.Name Then
                    isOutGeoDiff = True
                End If
            End If

            ' Intersects also matches polygons whose boundary touches the point. Overlapping
            ' polygons each produce one output record; no match writes nothing and still returns
            ' 0.
            Dim pSpatFilt As ISpatialFilter = New SpatialFilterClass
            With pSpatFilt
                .Geometry = CType(pIG, IGeometry)
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                .GeometryField = pFeatClsFromLayer.ShapeFieldName
            End With
            ' A non-recycling cursor returns a separate feature object for each row, so pFeatFrom
            ' stays valid while new rows are created.
            pFeatCur = pFeatClsFromLayer.Search(CType(pSpatFilt, IQueryFilter), False)
            pFeatFrom = pFeatCur.NextFeature
            Do Until pFeatFrom Is Nothing
                If isOutTable Then
                    'Create a new row in output table and copy the field values.
                    intErrLocator = 52
                    pNewRow = pTable.CreateRow
                    intErrLocator = 53
                    If IsNumeric(iRow) Then
                        pNewRow.Value(pOutFieldID2) = Int(iRow)  'write feature id to output table.
                    End If
                    intErrLocator = 54
                    For Each pObj As Object In pCollectFields.ReturnKeys
                        pFieldIndex = CShort(pCollectFields.GetValueString(CStr(pObj), ""))
                        pOutFieldIndex = CShort(pObj)
                        ' Null source values are skipped, so the target field keeps whatever value
                        ' CreateRow gave it.
                        If Not IsDBNull(pFeatFrom.Value(pOutFieldIndex)) Then
                            pNewRow.Value(pFieldIndex) = pFeatFrom.Value(pOutFieldIndex)
                        End If
                    Next
                    intErrLocator = 55
                    pNewRow.Store()
                    intErrLocator = 56
                Else
                    'Create new feature in output layer and copy values.
                    pNewFeature = pFeatClsToLayer.CreateFeature
                    intErrLocator = 57
                    If IsNumeric(iRow) Then
                        pNewFeature.Value(pOutFieldID2) = Int(iRow)
                    End If
                    intErrLocator = 58
                    Dim pPolyGeom As IPolygon
                    ' The polygon is copied and, when the input and output references differ by
                    ' name, projected into the output reference before being assigned.
                    pPolyGeom = CType(pFeatFrom.ShapeCopy, IPolygon)
                    If isOutGeoDiff Then
                        pPolyGeom.SpatialReference = pFeatFrom.Shape.SpatialReference
                        pPolyGeom.Project(pOutputSpatRef)
                    End If
                    pNewFeature.Shape = CType(pPolyGeom, IGeometry)
                    'Populate fields
                    intErrLocator = 59
                    For Each pObj As Object In pCollectFields.ReturnKeys
                        pFieldIndex = CShort(pCollectFields.GetValueString(CStr(pObj), ""))
                        pOutFieldIndex = CShort(pObj)
                        If Not IsDBNull(pFeatFrom.Value(pOutFieldIndex)) Then
                            pNewFeature.Value(pFieldIndex) = pFeatFrom.Value(pOutFieldIndex)
                        End If
                    Next
                    intErrLocator = 60
                    ' Each feature is stored as soon as its fields are set; nothing is batched.
                    pNewFeature.Store()
                    intErrLocator = 61
                End If
                pFeatFrom = pFeatCur.NextFeature
            Loop

        Catch ex As Exception
            ' A set intErrFlag means a setup message was already appended; setup checks leave
            ' through Exit Try rather than an exception, and return 1 after the Try.
            If intErrFlag = 0 Then
                If pNewErrMessage = "" Then
                    ' The parameter tag and intErrLocator are included so the failing step can be
                    ' traced.
                    pNewErrMessage = "Error when computing parameter " & pApField.TagName & " for the local watershed: " & ex.Message & " line= " & intErrLocator & "."
                Else
                    pNewErrMessage = pNewErrMessage & vbCrLf & "Error when computing parameter " & pApField.TagName & ": " & ex.Message & " line= " & intErrLocator & "."
                End If
            End If
            ' Any exception, including one after some records were stored, makes the method return
            ' 1.
            pIntErrState = 1
        Finally
            ' Runs on every exit, so messages from both success and failure reach the caller.
            dSupportingData.SetValue(pNewErrMessage, "MSG")
            If Not pFeatCur Is Nothing Then
                ' The cursor is released explicitly, not left for garbage collection, so the COM
                ' cursor on the input feature class is freed promptly.
                Marshal.ReleaseComObject(pFeatCur)
                pFeatCur = Nothing
            End If
        End Try
        ' Configuration failures leave through Exit Try without reaching the Catch block, so their
        ' flag is turned into the return value here.
        If intErrFlag <> 0 Then pIntErrState = 1
        Return pIntErrState
    End Function

    ''' <summary>
    ''' COM identities used by the ComClass attribute. Changing them changes the registered identity
    ''' that existing COM clients bind to.
    ''' </summary>
    Public Const ClassId As String = "3e58310d-93ab-4be4-b362-39be09e86e55"
    Public Const InterfaceId As String = "b875b831-d7ff-4839-9ced-0e4916ffd9b7"
    Public Const EventsId As String = "700f9552-6915-45d6-840c-216c6cfe5475"

    ''' <summary>
    ''' With no statements in its body, this function returns the default Short value, 0.
    ''' </summary>
    Public Function GetGlobalParameter(ByRef pApField As ApField, Optional ByRef pRaster As IRaster = Nothing, Optional ByRef pZonalRaster As IRaster = Nothing, _
        Optional ByRef pPolygon As IPolygon = Nothing, Optional ByRef dSupportingData As dCollection = Nothing) As Short Implements IWSHParamOp.GetGlobalParameter

    End Function

End Class
