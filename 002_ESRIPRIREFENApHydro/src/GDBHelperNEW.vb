' Shared helpers for ArcObjects work on feature classes, tables, layers and the geoprocessor. They
' create shapefiles, run spatial queries, read or build layer selections, make in-memory
' relationship classes and joins, look up coded value domains, add indexes, and add fields through
' the geoprocessor. Each method catches its own exceptions and reports them through a ByRef
' message string, signalling failure with Nothing, False, 0 or an empty string instead of
' throwing. ReturnFieldTypeString feeds AddFieldGP, and the geoprocessor methods save the
' AddOutputsToMap setting before a tool runs and restore it afterwards.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class GDBHelper
    ''' <summary>
    ''' Runs the SelectLayerByLocation tool on inputName, keeping the features that meet overlapType
    ''' against selectLayerName, in the tool's order of input layer, relationship, then selecting
    ''' layer. It returns True on success; on an exception it fills exMessage with the full
    ''' exception text and returns False.
    ''' </summary>
    Public Shared Function SelectFeaturesByLocationGP(ByVal inputName As String, ByVal selectLayerName As String, ByVal overlapType As String, ByRef exMessage As String) As Boolean
        Try
            Dim gpSelfByLoc As Geoprocessing.GeoProcessorClass = Nothing
            Dim bAddOutputsToMap As Boolean
            Try
                gpSelfByLoc = New Geoprocessing.GeoProcessorClass
                ' Saves the current AddOutputsToMap value so that it can be put back on both the
                ' success path and the catch path after adding outputs to the map is switched off
                ' for this call.
                bAddOutputsToMap = gpSelfByLoc.AddOutputsToMap
                gpSelfByLoc.AddOutputsToMap = False
                Dim v As IVariantArray
                v = New ESRI.ArcGIS.esriSystem.VarArrayClass
                v.Add(inputName)
                v.Add(overlapType)
                v.Add(selectLayerName)

                gpSelfByLoc.Execute("SelectLayerByLocation_management", v, Nothing)
                gpSelfByLoc.AddOutputsToMap = bAddOutputsToMap
                Return True
            Catch ex As Exception
                exMessage = ex.ToString()
                ' The null check covers an exception thrown by the GeoProcessorClass constructor
                ' itself, when there is no setting to restore yet.
                If gpSelfByLoc IsNot Nothing Then gpSelfByLoc.AddOutputsToMap = bAddOutputsToMap
                Return False
            End Try
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Opens the folder in path as a shapefile workspace and creates a feature class named
    ''' shapeName whose only defined field is SHAPE. The geometry argument is used only for its
    ''' geometry type and spatial reference and is not written to the new class. Returns Nothing and
    ''' fills exceptionMessage with message and stack trace on failure.
    ''' </summary>
    Public Shared Function CreateShapefile(ByVal path As String, ByVal shapeName As String, ByVal geometry As IGeometry, ByRef exceptionMessage As String) As IFeatureClass
        Try
            Dim workspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
            Dim ws As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace

            workspaceFactory = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass()
            ' The second argument of OpenFromFile is a window handle, and 0 means no parent
            ' window.
            ws = workspaceFactory.OpenFromFile(path, 0)

            Dim newFields As ESRI.ArcGIS.Geodatabase.IFields
            newFields = New ESRI.ArcGIS.Geodatabase.Fields()

            Dim fieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
            ' IFieldsEdit is the writable interface of the same Fields object, so fields added
            ' through it show up in newFields, which is what gets passed to CreateFeatureClass.
            fieldsEdit = newFields

            ' Create shape field for the new feature class
            Dim oField As ESRI.ArcGIS.Geodatabase.IField
            oField = New ESRI.ArcGIS.Geodatabase.Field

            Dim newField As ESRI.ArcGIS.Geodatabase.IFieldEdit
            newField = oField

            newField.Name_2 = "SHAPE"
            newField.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry
            ' The feature class requires a feature definition
            Dim geometryDef As ESRI.ArcGIS.Geodatabase.IGeometryDef
            geometryDef = New ESRI.ArcGIS.Geodatabase.GeometryDef

            Dim geometryDefEdit As ESRI.ArcGIS.Geodatabase.IGeometryDefEdit
            geometryDefEdit = geometryDef
            ' A polygon argument gives a polygon shapefile in the polygon's spatial reference, and
            ' a point gives a point shapefile.
            geometryDefEdit.GeometryType_2 = geometry.GeometryType
            geometryDefEdit.SpatialReference_2 = geometry.SpatialReference

            newField.GeometryDef_2 = geometryDef
            fieldsEdit.AddField(oField)
            ' The "SHAPE" argument must match the geometry field name set above. The two Nothing
            ' arguments leave the class and extension identifiers unset, and the empty string
            ' passes no configuration keyword.
            Return ws.CreateFeatureClass(shapeName, newFields, Nothing, Nothing, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, "SHAPE", "")
        Catch ex As Exception
            exceptionMessage = ex.Message + "," + ex.StackTrace
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same steps as the other CreateShapefile overload, except that the geometry type and spatial
    ''' reference come directly from the caller rather than from a sample geometry.
    ''' </summary>
    Public Shared Function CreateShapefile(ByVal path As String, ByVal shapeName As String, ByVal geometryType As esriGeometryType, ByVal spatialRef As ISpatialReference, ByRef exMessage As String) As IFeatureClass
        Try
            Dim workspaceFactory As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
            Dim ws As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace

            workspaceFactory = New ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass()
            ws = workspaceFactory.OpenFromFile(path, 0)

            Dim newFields As ESRI.ArcGIS.Geodatabase.IFields
            newFields = New ESRI.ArcGIS.Geodatabase.Fields()

            Dim fieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit
            fieldsEdit = newFields

            ' Create shape field for the new feature class
            Dim oField As ESRI.ArcGIS.Geodatabase.IField
            oField = New ESRI.ArcGIS.Geodatabase.Field

            Dim newField As ESRI.ArcGIS.Geodatabase.IFieldEdit
            newField = oField

            newField.Name_2 = "SHAPE"
            newField.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry
            ' The feature class requires a feature definition
            Dim geometryDef As ESRI.ArcGIS.Geodatabase.IGeometryDef
            geometryDef = New ESRI.ArcGIS.Geodatabase.GeometryDef

            Dim geometryDefEdit As ESRI.ArcGIS.Geodatabase.IGeometryDefEdit
            geometryDefEdit = geometryDef
            geometryDefEdit.GeometryType_2 = geometryType
            geometryDefEdit.SpatialReference_2 = spatialRef

            newField.GeometryDef_2 = geometryDef
            fieldsEdit.AddField(oField)
            Return ws.CreateFeatureClass(shapeName, newFields, Nothing, Nothing, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, "SHAPE", "")
        Catch ex As Exception
            exMessage = ex.Message + "," + ex.StackTrace
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps an ArcObjects field type to the type keyword the AddField geoprocessing tool expects,
    ''' for example esriFieldTypeInteger to "LONG" and esriFieldTypeSmallInteger to "SHORT". Any
    ''' type not listed, such as esriFieldTypeGUID, gives an empty string without touching
    ''' exceptionMessage.
    ''' </summary>
    Public Shared Function ReturnFieldTypeString(ByVal fieldType As ESRI.ArcGIS.Geodatabase.esriFieldType, ByRef exceptionMessage As String) As String
        Try
            Dim sFieldType As String = ""

            Select Case fieldType
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    sFieldType = "LONG"
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
                    sFieldType = "TEXT"
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSingle
                    sFieldType = "FLOAT"
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                    sFieldType = "DOUBLE"
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger
                    sFieldType = "SHORT"
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDate
                    sFieldType = "DATE"
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeBlob
                    sFieldType = "BLOB"
                Case ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeRaster
                    sFieldType = "RASTER"
            End Select

            Return sFieldType
        Catch ex As Exception
            exceptionMessage = ex.Message + "," + ex.StackTrace
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a relationship class in memory between two object classes, from originPK on the
    ''' primary class to originFK on the foreign class, with the given cardinality. Its name joins
    ''' the alias names, so aliases "Rivers" and "Gauges" give "RiversToGauges". Nothing is written
    ''' to the geodatabase, and Nothing is returned on failure.
    ''' </summary>
    Public Shared Function JoinObjectClassesInMemory(ByVal primaryClass As IObjectClass, ByVal foreignClass As IObjectClass, ByVal cardinality As ESRI.ArcGIS.Geodatabase.esriRelCardinality, ByVal originPK As String, ByVal originFK As String, ByRef exMessage As String) As IRelationshipClass
        Try
            Dim relFact As IMemoryRelationshipClassFactory = New MemoryRelationshipClassFactoryClass()
            Return relFact.Open(primaryClass.AliasName + "To" + foreignClass.AliasName, primaryClass, originPK, foreignClass, originFK, "forward", "backward", cardinality)
        Catch ex As Exception
            exMessage = ex.ToString() + "," + ex.StackTrace
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a cursor over the layer's selected features, or over every feature when nothing is
    ''' selected. It sets selCount and, through the optional ByRef arguments, the selection set used
    ''' and whether the whole class was taken. It returns Nothing on success and the exception text
    ''' on failure, which is also copied into exMessage with the stack trace.
    ''' </summary>
    Public Shared Function GetLayerSelection(ByVal featureLayer As IFeatureLayer, ByRef featureCursor As IFeatureCursor, ByRef selCount As Long, ByRef exMessage As String, Optional ByRef selectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet = Nothing, Optional ByRef selectedAll As Boolean = False) As String
        Try
            Dim featureClass As IFeatureClass = featureLayer.FeatureClass
            Dim pFlSel As IFeatureSelection = featureLayer
            selectionSet = pFlSel.SelectionSet
            If selectionSet.Count = 0 Then
                ' With no selection, a null query filter selects every row of the class as an ID
                ' set. For example, a layer with 0 of 500 features selected gives a cursor over
                ' all 500, selCount 500 and selectedAll True.
                selectionSet = featureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, Nothing)
                ' Passing False as the recycling flag makes the cursor return a separate feature
                ' object per row, so callers can keep features after moving on.
                selectionSet.Search(Nothing, False, featureCursor)
                Dim pTable As ITable = featureClass
                selCount = pTable.RowCount(Nothing)
                selectedAll = True
            Else
                selectionSet.Search(Nothing, False, featureCursor)
                selCount = selectionSet.Count
            End If
        Catch ex As Exception
            exMessage = ex.ToString() + "," + ex.StackTrace
            Return ex.ToString()
        End Try
    End Function
    ''' <summary>
    ''' Returns the layer's current selection set, or a set holding every feature of its class when
    ''' the selection is empty. In that case selectedAll is set to True. Returns Nothing and fills
    ''' exMessage on failure.
    ''' </summary>
    Public Shared Function GetLayerSelection(ByVal featureLayer As IFeatureLayer, ByRef exMessage As String, Optional ByRef selectedAll As Boolean = False) As ESRI.ArcGIS.Geodatabase.ISelectionSet
        Try
            Dim featureClass As IFeatureClass = featureLayer.FeatureClass
            Dim pFlSel As IFeatureSelection = featureLayer
            Dim selectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet
            selectionSet = pFlSel.SelectionSet
            If selectionSet.Count = 0 Then
                ' The default scratch workspace is passed as the selection container for the
                ' select-all set. The other overload passes Nothing here.
                Dim workspace As ESRI.ArcGIS.Geodatabase.IWorkspace = New ESRI.ArcGIS.DataSourcesGDB.ScratchWorkspaceFactoryClass().DefaultScratchWorkspace
                selectionSet = featureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, workspace)
                selectedAll = True
            End If
            Return selectionSet
        Catch ex As Exception
            exMessage = ex.ToString() + "," + ex.StackTrace
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Joins pTable to the layer in memory, matching sLayerField on the layer's display feature
    ''' class to sTableField on the table, as one-to-one. As a left outer join it keeps every layer
    ''' feature, and those without a match get null joined values.
    ''' </summary>
    Public Shared Function JoinTableToLayer(ByVal pFeatureLayer As IGeoFeatureLayer, ByVal pTable As ITable, ByVal sLayerField As String, ByVal sTableField As String, ByRef exMessage As String) As Boolean
        Try
            Dim relFactory As IMemoryRelationshipClassFactory
            relFactory = New MemoryRelationshipClassFactoryClass
            Dim pRelClass As IRelationshipClass
            ' DisplayFeatureClass is the class the layer currently draws from, so the new
            ' relationship is built on top of whatever the layer already displays.
            pRelClass = relFactory.Open("Join", CType(pFeatureLayer.DisplayFeatureClass, IObjectClass), sLayerField, CType(pTable, IObjectClass), sTableField, "forward", "backward", esriRelCardinality.esriRelCardinalityOneToOne)
            CType(pFeatureLayer, IDisplayRelationshipClass).DisplayRelationshipClass(pRelClass, esriJoinType.esriLeftOuterJoin)
            Return True
        Catch ex As Exception
            exMessage = ex.ToString() + "," + ex.StackTrace
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Passing Nothing as the relationship class to DisplayRelationshipClass removes the layer's
    ''' join, so the layer shows only its own feature class fields again.
    ''' </summary>
    Public Shared Function RemoveAllJoinsLayer(ByVal featureLayer As IFeatureLayer, ByRef exMessage As String) As Boolean
        Try
            Dim dispRCls As IDisplayRelationshipClass = featureLayer
            dispRCls.DisplayRelationshipClass(Nothing, ESRI.ArcGIS.Geodatabase.esriJoinType.esriLeftOuterJoin)
            Return True
        Catch ex As Exception
            exMessage = ex.ToString() + "," + ex.StackTrace
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens a search cursor over the features whose shape meets SpatialRelation with geometry, and
    ''' sets featureCount with a separate FeatureCount call using the same filter. The count is a
    ''' second query, so for large classes the variant without a count does less work. Returns
    ''' Nothing if anything throws.
    ''' </summary>
    Public Shared Function SpatialQuery(ByVal featureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal geometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal SpatialRelation As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum, ByRef featureCount As Long, ByRef exMessage As String) As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim spatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Try
            spatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass()
            spatialFilter.Geometry = geometry
            spatialFilter.GeometryField = featureClass.ShapeFieldName
            spatialFilter.SpatialRel = SpatialRelation
            ' The non-recycling cursor gives a new feature object per row, so features fetched
            ' earlier stay valid while iterating.
            Dim feaCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = featureClass.Search(spatialFilter, False)
            featureCount = featureClass.FeatureCount(spatialFilter)
            Return feaCursor
        Catch ex As System.Exception
            Return Nothing
        Finally
            If (spatialFilter IsNot Nothing) Then
                ' The filter is released in Finally so the COM object is freed on both the success
                ' and failure paths.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(spatialFilter)
                spatialFilter = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same spatial filter and search cursor as SpatialQuery, without the extra FeatureCount query.
    ''' </summary>
    Public Shared Function SpatialQueryWithoutFeatureCount(ByVal featureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal geometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal SpatialRelation As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum, ByRef exMessage As String) As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim spatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Try
            spatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass()
            spatialFilter.Geometry = geometry
            spatialFilter.GeometryField = featureClass.ShapeFieldName
            spatialFilter.SpatialRel = SpatialRelation
            Return featureClass.Search(spatialFilter, False)
        Catch ex As System.Exception
            Return Nothing
        Finally
            If (spatialFilter IsNot Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(spatialFilter)
                spatialFilter = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Like SpatialQuery but returns an update cursor, so callers can change or delete the matching
    ''' rows through it. featureCount again comes from a separate count with the same filter.
    ''' </summary>
    Public Shared Function SpatialQueryforUpdate(ByVal featureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal geometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal SpatialRelation As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum, ByRef featureCount As Long, ByRef exMessage As String) As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim spatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Try
            spatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass()
            spatialFilter.Geometry = geometry
            spatialFilter.GeometryField = featureClass.ShapeFieldName
            spatialFilter.SpatialRel = SpatialRelation
            Dim feaCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = featureClass.Update(spatialFilter, False)
            featureCount = featureClass.FeatureCount(spatialFilter)
            Return feaCursor
        Catch ex As System.Exception
            Return Nothing
        Finally
            If (spatialFilter IsNot Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(spatialFilter)
                spatialFilter = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns an update cursor for the features matching the spatial relation, without counting
    ''' them first.
    ''' </summary>
    Public Shared Function SpatialQueryforUpdateWithoutFeatureCount(ByVal featureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal geometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal SpatialRelation As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum, ByRef exMessage As String) As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim spatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Try
            spatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass()
            spatialFilter.Geometry = geometry
            spatialFilter.GeometryField = featureClass.ShapeFieldName
            spatialFilter.SpatialRel = SpatialRelation
            Return featureClass.Update(spatialFilter, False)
        Catch ex As System.Exception
            Return Nothing
        Finally
            If (spatialFilter IsNot Nothing) Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(spatialFilter)
                spatialFilter = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Counts the features whose shape meets SpatialRelation with geometry, without opening a
    ''' cursor. Returns 0 when an exception is thrown, so a failure looks the same as no matches.
    ''' </summary>
    Public Shared Function ReturnFeatureCountByLocation(ByVal featureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal geometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal SpatialRelation As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum, ByRef exMessage As String) As Long
        Dim spatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Try
            spatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass()
            spatialFilter.Geometry = geometry
            spatialFilter.GeometryField = featureClass.ShapeFieldName
            spatialFilter.SpatialRel = SpatialRelation

            Return featureClass.FeatureCount(spatialFilter)
        Catch ex As System.Exception
            Return 0
        Finally
            spatialFilter = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up a coded value domain entry by its description, compared case-insensitively, and
    ''' returns that entry's code as a string. With names "Open" and "Closed" for codes 1 and 2,
    ''' "closed" returns "2". When no entry matches, the loop ends and the function returns Nothing.
    ''' </summary>
    Public Shared Function ReturnCodedValueDomainCode(ByVal codedValueDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain, ByVal DomainName As String, ByRef exMessage As String) As String
        Try
            For I As Integer = 0 To codedValueDomain.CodeCount - 1
                ' CompareMethod.Text makes the match ignore case, so the first entry whose
                ' description equals DomainName in any casing wins.
                If StrComp(DomainName, codedValueDomain.Name(I), CompareMethod.Text) = 0 Then
                    Return CStr(codedValueDomain.Value(I))
                End If
            Next
        Catch ex As System.Exception
            exMessage = ex.ToString + "," + ex.StackTrace
        End Try
    End Function

    ''' <summary>
    ''' Reverse of ReturnCodedValueDomainCode: finds the entry whose code, converted to a string,
    ''' equals domainValue ignoring case, and returns its description. With codes 1 and 2 named
    ''' "Open" and "Closed", "2" returns "Closed". A missing domain gives an empty string and a
    ''' message, while no match gives Nothing.
    ''' </summary>
    Public Shared Function ReturnCodedValueDomainName(ByVal codedValueDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain, ByVal domainValue As String, ByRef exMessage As String) As String
        Try
            If codedValueDomain Is Nothing Then
                exMessage = "The coded value domain is nothing."
                Return ""
            Else
                For I As Integer = 0 To codedValueDomain.CodeCount - 1
                    If StrComp(domainValue, CType(codedValueDomain.Value(I), String), CompareMethod.Text) = 0 Then
                        Return codedValueDomain.Name(I)
                    End If
                Next
            End If
        Catch ex As System.Exception
            exMessage = ex.ToString + "," + ex.StackTrace
        End Try
    End Function


    ''' <summary>
    ''' Adds a single-field index on fieldName unless the table already has an index that includes
    ''' that field. The new index is named after the field, so "STREAMID" gets "STREAMID_Index". The
    ''' String result is never assigned, and any failure is reported only through exMessage.
    ''' </summary>
    Public Shared Function AddFieldIndexOrig(ByVal table As ESRI.ArcGIS.Geodatabase.ITable, ByVal fieldName As String, ByRef exMessage As String) As String
        Try
            Dim indicesOfTheField As ESRI.ArcGIS.Geodatabase.IEnumIndex = table.Indexes.FindIndexesByFieldName(fieldName)
            ' Reset puts the enumerator at its start, so Next returns the first existing index on
            ' the field, or Nothing when there is none.
            indicesOfTheField.Reset()
            Dim index As ESRI.ArcGIS.Geodatabase.IIndex = indicesOfTheField.Next
            If index Is Nothing Then
                index = New ESRI.ArcGIS.Geodatabase.Index()
                Dim indexEdit As ESRI.ArcGIS.Geodatabase.IIndexEdit = index
                Dim fields As ESRI.ArcGIS.Geodatabase.IFields = New ESRI.ArcGIS.Geodatabase.Fields()
                Dim fieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit = fields
                ' The index field collection is sized to one and filled with the table's own field
                ' object for fieldName, looked up by its position.
                fieldsEdit.FieldCount_2 = 1
                fieldsEdit.Field_2(0) = table.Fields.Field(table.FindField(fieldName))
                indexEdit.Fields_2 = fields
                indexEdit.Name_2 = fieldName & "_Index"
                table.AddIndex(index)
            End If
        Catch ex As System.Exception
            exMessage = "AddFieldIndexOrig : " & ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Hands index creation to the shared utilities object reached through ApConfigWork, using the
    ''' same field name plus "_Index" naming as AddFieldIndexOrig. Failures are reported only
    ''' through exMessage.
    ''' </summary>
    Public Shared Function AddFieldIndex(ByVal table As ESRI.ArcGIS.Geodatabase.ITable, ByVal fieldName As String, ByRef exMessage As String) As String
        Try
            ApConfigWork.pApProgMgr.pUtils.AddFieldIndex(table, fieldName, fieldName & "_Index")
        Catch ex As System.Exception
            exMessage = "AddFieldIndex : " & ex.ToString
        End Try

    End Function
    ''' <summary>
    ''' Adds the field described by the ApField with the given tag to the layer through the AddField
    ''' geoprocessing tool. It takes name, type keyword, alias and domain from that ApField. Returns
    ''' True when the tool ends without errors; otherwise it returns False and exMessage describes
    ''' the exception or the tool's messages.
    ''' </summary>
    Public Shared Function AddFieldGP(ByVal apLayer As ApLayer, ByVal fieldTag As String, ByRef exMessage As String) As Boolean
        Try
            Dim apField As ApField = apLayer.Fields.GetApFieldByTagName(fieldTag)
            Dim sFieldType As String = ReturnFieldTypeString(apField.FieldType, exMessage)

            ' exMessage is ByRef and shared with ReturnFieldTypeString, so any non-empty text
            ' stops the method here, including text the caller passed in. An unlisted field type
            ' only yields an empty type keyword and does not stop it.
            If exMessage <> "" Then
                Return False
            End If

            Dim v As IVariantArray = New ESRI.ArcGIS.esriSystem.VarArrayClass()

            ' With a target location, the tool gets a full path such as
            ' "C:\data\hydro.gdb\Streams". Without one, it gets the bare layer name, which the
            ' tool resolves against the current workspace or map layers.
            If apLayer.TargetLocation <> "" Then
                v.Add(apLayer.TargetLocation & "\" & apLayer.Name)
            Else
                v.Add(apLayer.Name)
            End If
            v.Add(apField.Name)
            v.Add(sFieldType)
            ' The empty strings leave precision, scale, length and the required setting at the
            ' tool's defaults. The fixed "NULLABLE" makes the new field accept nulls.
            v.Add("")
            v.Add("") 'Precision
            v.Add("") 'Scale
            v.Add(apField.AliasName)
            v.Add("NULLABLE")
            v.Add("")
            v.Add(apField.DomainName)

            Dim gpResult As Geoprocessing.IGeoProcessorResult = New Geoprocessing.GeoProcessorClass().Execute("AddField_management", v, Nothing)

            ' Geoprocessor severity is 0 for messages, 1 for warnings and 2 for errors, so a run
            ' that only produced warnings still counts as success.
            If gpResult.MaxSeverity < 2 Then
                Return True
            Else
                exMessage = "AddFieldGPerror :  returned error: " & ReturnGPMessages(gpResult)
            End If
        Catch ex As System.Exception
            exMessage = "AddFieldGPerror : " & ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Adds a nullable field to the table or feature class at objectclassPath with the AddField
    ''' tool. The field name is also used as its alias, and fieldType is a type keyword such as
    ''' those from ReturnFieldTypeString. baddToMap decides whether tool output is added to the map
    ''' during the call. The previous setting is restored in Finally.
    ''' </summary>
    Public Shared Function AddFieldToObjectClass(ByVal objectclassPath As String, ByVal fieldName As String, ByVal fieldType As String, ByRef exMessage As String, Optional ByRef baddToMap As Boolean = False) As Boolean
        Dim gp As Geoprocessing.GeoProcessor
        Dim bAddOutPutToMap As Boolean
        Try
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()
            bAddOutPutToMap = gp.AddOutputsToMap
            gp.AddOutputsToMap = baddToMap

            Dim v As IVariantArray = New ESRI.ArcGIS.esriSystem.VarArrayClass()

            v.Add(objectclassPath)
            v.Add(fieldName)
            v.Add(fieldType)
            v.Add("")
            v.Add("") 'Precision
            v.Add("") 'Scale
            v.Add(fieldName)
            v.Add("NULLABLE")
            v.Add("")
            v.Add("")

            Dim gpResult As Geoprocessing.IGeoProcessorResult = gp.Execute("AddField_management", v, Nothing)

            If gpResult.MaxSeverity < 2 Then
                Return True
            End If
            ' Reached only when the highest severity is 2 or more, so exMessage receives the
            ' tool's messages from a failed run.
            exMessage = ReturnGPMessages(gpResult)
            Return False
        Catch ex As System.Exception
            exMessage = ex.ToString
        Finally
            ' The null check matters because an exception in the geoprocessor constructor leaves
            ' gp unset, and restoring would then fail inside Finally.
            If gp IsNot Nothing Then gp.AddOutputsToMap = bAddOutPutToMap
        End Try
    End Function

End Class
