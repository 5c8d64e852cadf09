' Helpers for ArcObjects work on geodatabases and ArcMap documents: they copy feature class
' schemas, build fields and geometry definitions, find feature classes, coded-domain names,
' map-frame elements and layers, set the edit target, and run spatial queries.
' CopyFeatureClass2Dataset depends on GetLastName for its default name and hands a cloned field
' set to CreateDatasetFeatureClass. CreateGeometryField builds a geometry definition and passes it
' through CreateField, which does the field construction. The methods keep no state of their own
' between calls. Their failure behaviour differs: some show a message box, some log, and some
' quietly return Nothing or an empty string.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Carto
Imports Microsoft.Win32


Namespace ESRI.PRIREFEN.ApFramework
Partial Public Class ApUtilsGen

#Region "basic"
    ''' <summary>
    ''' Creates an empty feature class inside pFeatureDatasetTarget with the source's schema, minus
    ''' any fields named in pExcludedFields; no features are copied. It returns what
    ''' CreateDatasetFeatureClass returns, or Nothing after showing a message box if any step raises
    ''' an error.
    ''' </summary>
    Public Function CopyFeatureClass2Dataset(ByRef pFeatureDatasetTarget As ESRI.ArcGIS.Geodatabase.IFeatureDataset, ByRef pFeatureClassSource As ESRI.ArcGIS.Geodatabase.IFeatureClass, Optional ByVal TargetName As String = "", Optional ByVal pExcludedFields As ApFields = Nothing) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        'copy fc to dataset
        On Error GoTo ErrHand
        Dim pFields As IFields = pFeatureClassSource.Fields
        Dim sName As String
        ' The feature type, shape type and class IDs are read from the source so the new class is
        ' built the same way.
        Dim pFeatureType = pFeatureClassSource.FeatureType
        ' With no target name, the source's dataset name is reduced by GetLastName to its last
        ' dotted segment, so a qualified "OWNER.ROADS" becomes "ROADS".
        If TargetName = "" Then
            sName = CType(pFeatureClassSource, IDataset).Name
            sName = GetLastName(sName)
            TargetName = sName
        End If
        ' The source field set is cloned before anything is deleted, so the source feature class's
        ' own fields are never edited. The second branch below clones only when no exclusion pass
        ' ran, so exactly one clone is made.
        Dim pClone As esriSystem.IClone = CType(pFields, IClone)
        Dim pOutFields As IFields = Nothing

        If Not pExcludedFields Is Nothing AndAlso pExcludedFields.Count > 0 Then
            pOutFields = CType(pClone.Clone(), IFields)
            Dim pFieldsEdit As IFieldsEdit = CType(pOutFields, IFieldsEdit)
            Dim pField As ApField
            Dim pGeoField As IField
            ' Each excluded ApField gets its index written back with its position in the clone, or
            ' a negative value when the name is absent. This changes the caller's collection.
            ' Names that are not found are simply skipped.
            For Each pField In pExcludedFields.Values
                pField.index = pOutFields.FindField(pField.Name)
                If pField.index >= 0 Then
                    pGeoField = pOutFields.Field(pField.index)
                    ' Deleting by the field object rather than by index avoids positions shifting
                    ' as earlier fields are removed.
                    pFieldsEdit.DeleteField(pGeoField)
                End If
            Next
        End If
        If pOutFields Is Nothing Then
            pOutFields = CType(pClone.Clone(), IFields)
        End If
        Return CreateDatasetFeatureClass(pFeatureDatasetTarget, TargetName, pFeatureType, pFeatureClassSource.ShapeType,
             pOutFields, pFeatureClassSource.CLSID, pFeatureClassSource.EXTCLSID, "", "OID", "Shape", Nothing, False, False)
' Reached only through On Error, because the Return above leaves the function first. Control then
' falls out of the function and returns Nothing.
ErrHand:
        MsgBox("from copyfeatureclass: " & Err.Number & ", " & Err.Description)

    End Function
    ''' <summary>
    ''' Returns the text after the last "." by taking the final element of the array filled by
    ''' StringParser. When the parser reports no segments, the input is returned unchanged.
    ''' </summary>
    Public Function GetLastName(ByVal sName As String) As String
        'c:\data\demo\test.mdb\fc1
        Dim sNames() As String
        Dim iNum As Int16
        iNum = ApConfigBasic.StringParser(sName, ".", sNames)
        If iNum >= 1 Then
            Return sNames(iNum - 1)
        Else
            Return sName
        End If

    End Function


    ''' <summary>
    ''' Creates an empty feature class directly in a workspace from a clone of the source fields,
    ''' keeping the source's class IDs, feature type and shape field name. With no target name, the
    ''' source's alias name is used. On error it calls ShowErrorMsg and returns Nothing.
    ''' </summary>
    Public Function CopyFeatureClass2Workspace(ByRef pWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByRef pFeatureClassSource As ESRI.ArcGIS.Geodatabase.IFeatureClass, Optional ByVal TargetName As String = "") As ESRI.ArcGIS.Geodatabase.FeatureClass
        Dim pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace

        On Error GoTo ErrHand
        If TargetName = "" Then TargetName = pFeatureClassSource.AliasName
        'Copy the feature class and set the invisible properties of the Shape field to the selected SRS and Z domain
        Dim pClone As IClone = CType(pFeatureClassSource.Fields, IClone)
        Return pWorkspace.CreateFeatureClass(TargetName, CType(pClone.Clone, IFields), pFeatureClassSource.CLSID, _
        pFeatureClassSource.EXTCLSID, pFeatureClassSource.FeatureType, pFeatureClassSource.ShapeFieldName, "")
ErrHand:
        ShowErrorMsg("CopyFeatureClass2workspace")

    End Function
    ''' <summary>
    ''' Builds a geometry field named ShpFldName, "Shape" by default. Its single spatial-index grid
    ''' is sized from the spatial reference when GridSize is 0.
    ''' </summary>
    Public Function CreateGeometryField(ByVal geomType As ESRI.ArcGIS.Geometry.esriGeometryType, Optional ByVal GridSize As Double = 0, Optional ByVal avgNumPts As Integer = 0, Optional ByVal hasM As Boolean = False, Optional ByVal hasZ As Boolean = False, Optional ByVal SpatialRef As ISpatialReference = Nothing, Optional ByVal ShpFldName As String = "Shape") As IField
        Dim pGeodef As IGeometryDef
        Dim pGeoDefEdit As IGeometryDefEdit
        'Create a geometry definition
        On Error GoTo ErrHand
        Dim pgeoField As IField
        pGeodef = New GeometryDefClass()
        pGeoDefEdit = CType(pGeodef, IGeometryDefEdit)
        Dim minX As Double
        Dim maxX As Double
        Dim minY As Double
        Dim maxY As Double
        Dim deltaX As Double
        Dim deltaY As Double
        Dim deltaXy As Double
        ' Grid size is derived only when the caller passes 0. Select Case True takes the first
        ' branch whose TypeOf test holds. A projected system uses its XY domain: a domain 900000
        ' wide and 400000 high gives 900000 / 50 = 18000. A domain 100000 wide gives 2000, which
        ' is raised to the 5000 minimum.
        If GridSize = 0 Then
            If Not SpatialRef Is Nothing Then
                Select Case True
                    Case TypeOf SpatialRef Is IProjectedCoordinateSystem
                        SpatialRef.GetDomain(minX, maxX, minY, maxY)
                        deltaX = Math.Abs(maxX - minX)
                        deltaY = Math.Abs(maxY - minY)
                        deltaXy = CType(IIf(deltaX > deltaY, deltaX, deltaY), Double)
                        'set default grid_size to 1/50 of the maximum (x, y) extent of this dataset:
                        GridSize = deltaXy / 50
                        'but, for small datasets make it at least 5000 
                        GridSize = CType(IIf(GridSize > 5000, GridSize, 5000), Double)
                    ' Geographic systems, in either interface version, get a grid of 10 because
                    ' their coordinates are in degrees. Any other spatial reference, or none at
                    ' all, gets 5000.
                    Case TypeOf SpatialRef Is IGeographicCoordinateSystem
                        GridSize = 10
                    Case TypeOf SpatialRef Is IGeographicCoordinateSystem2
                        GridSize = 10
                    Case Else
                        GridSize = 5000
                End Select
            Else
                GridSize = 5000
            End If
        End If
        With pGeoDefEdit
            .GeometryType = geomType
            .GridCount = 1
            .set_GridSize(0, GridSize)
            ' An average of 0 points per shape is replaced by 2.
            If avgNumPts <> 0 Then
                .AvgNumPoints = avgNumPts
            Else
                .AvgNumPoints = 2
            End If
            .HasM = hasM
            .HasZ = hasZ
        End With
        ' The spatial reference is set only when one was given, so a null argument leaves the
        ' definition's default in place.
        If Not SpatialRef Is Nothing Then
            pGeoDefEdit.SpatialReference = SpatialRef
        End If
        Return CreateField(ShpFldName, esriFieldType.esriFieldTypeGeometry, "", CType(pGeoDefEdit, IGeometryDef))
' On error, pgeoField has never been assigned, so the function returns Nothing after the message
' box.
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "createGeometryField")
        Return pgeoField
    End Function

    ''' <summary>
    ''' Opens a feature class by name and turns any exception from OpenFeatureClass, such as a
    ''' missing name, into a Nothing result.
    ''' </summary>
    Public Function GetpFeatureClassInWorkspace(ByRef pFeatureWorkspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace, ByVal sName As String) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Try
            pFeatureClass = pFeatureWorkspace.OpenFeatureClass(sName)
            Return pFeatureClass
        Catch ex As Exception
            pFeatureClass = Nothing
            Return pFeatureClass
        End Try

    End Function

    ''' <summary>
    ''' Walks pDataset.Subsets in order and returns the first subset whose name matches sName,
    ''' ignoring case. Only sName is trimmed, not the subset names. If nothing matches, it returns
    ''' Nothing, and the same happens when any call or cast throws.
    ''' </summary>
    Public Function GetpFeatureClass(ByRef pDataset As ESRI.ArcGIS.Geodatabase.IDataset, ByVal sName As String) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        'search featureclass(sName) in dataset (pDataset => workspace)
        Dim pSubsets As ESRI.ArcGIS.Geodatabase.IEnumDataset
        Dim pSubset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim pFeatureclass As ESRI.ArcGIS.Geodatabase.IFeatureClass = Nothing
        Try
            pSubsets = pDataset.Subsets
            pSubset = pSubsets.Next
            sName = UCase(Trim(sName))
            Do While Not pSubset Is Nothing
                If UCase(pSubset.Name) = sName Then
                    pFeatureclass = CType(pSubset, IFeatureClass)
                    Exit Do
                End If
                pSubset = pSubsets.Next
            Loop
            Return pFeatureclass
        Catch ex As Exception
            pFeatureclass = Nothing
            Return pFeatureclass
        End Try

    End Function

    ''' <summary>
    ''' Builds a new, separate field with the given name and copies type, domain, editability,
    ''' length, precision, scale and required from pField. The source field object is not altered.
    ''' </summary>
    Public Function RenamepField(ByRef pField As ESRI.ArcGIS.Geodatabase.IField, ByVal sName As String) As ESRI.ArcGIS.Geodatabase.IField
        Dim pFieldEdit1 As ESRI.ArcGIS.Geodatabase.IFieldEdit
        pFieldEdit1 = New ESRI.ArcGIS.Geodatabase.Field
        pFieldEdit1.Name = sName
        pFieldEdit1.Type = pField.Type
        pFieldEdit1.Domain = pField.Domain
        pFieldEdit1.Editable = pField.Editable
        pFieldEdit1.Length = pField.Length
        pFieldEdit1.Precision = pField.Precision
        pFieldEdit1.Scale = pField.Scale
        pFieldEdit1.Required = pField.Required
        Return CType(pFieldEdit1, ESRI.ArcGIS.Geodatabase.IField)
    End Function

    ''' <summary>
    ''' Resolves the folder for a personal geodatabase and defers creation or opening to
    ''' CreateMDBWorkSpace. With no sPath, the application's directory is used. The path goes
    ''' through GetPathNameWithBackSlash before being joined with sName. bExist is passed ByRef to
    ''' that call.
    ''' </summary>
    Public Function GetMDBWorkspace(ByVal sName As String, ByRef bExist As Boolean, Optional ByVal sPath As String = "") As ESRI.ArcGIS.Geodatabase.IWorkspace
        If sPath = "" Then
            sPath = My.Application.Info.DirectoryPath
        End If
        sPath = ApConfigBasic.GetPathNameWithBackSlash(sPath)
        Return CreateMDBWorkSpace(sName, bExist, sPath)
    End Function

    ''' <summary>
    ''' Creates a field of any type. The alias defaults to the name. Errors are logged, and the
    ''' partly built field is returned, or Nothing if construction itself failed.
    ''' </summary>
    Public Function CreateField(ByVal strName As String, ByVal FieldType As ESRI.ArcGIS.Geodatabase.esriFieldType, Optional ByVal strAliasName As String = "", Optional ByVal geoDef As IGeometryDef = Nothing, Optional ByVal blnNullable As Boolean = True, Optional ByVal intLength As Short = Nothing, Optional ByVal intPrecision As Short = Nothing) As ESRI.ArcGIS.Geodatabase.IField
        Dim Field As ESRI.ArcGIS.Geodatabase.IField
        Dim Fieldedit As ESRI.ArcGIS.Geodatabase.IFieldEdit
        Field = Nothing
        Fieldedit = Nothing
        Try
            Field = New ESRI.ArcGIS.Geodatabase.Field
            Fieldedit = CType(Field, ESRI.ArcGIS.Geodatabase.IFieldEdit)

            Fieldedit.Name = strName
            Fieldedit.Type = FieldType
            If strAliasName = "" Then Fieldedit.AliasName = strName Else Fieldedit.AliasName = strAliasName
            ' IsNullable is never set on OID fields.
            If Not FieldType = esriFieldType.esriFieldTypeOID Then
                ' blnNullable, intLength and intPrecision are value types, so IsNothing is False
                ' for them and they are always assigned. An omitted length or precision arrives as
                ' 0 and is written as 0.
                If Not IsNothing(blnNullable) Then Fieldedit.IsNullable = blnNullable
            End If

            ' Length and precision are applied only to non-geometry fields. The geometry
            ' definition is applied only to geometry fields, and only when one is supplied.
            If Not FieldType = esriFieldType.esriFieldTypeGeometry Then
                If Not IsNothing(intLength) Then Fieldedit.Length = intLength
                If Not IsNothing(intPrecision) Then Fieldedit.Precision = intPrecision
            End If

            If FieldType = esriFieldType.esriFieldTypeGeometry Then
                If Not geoDef Is Nothing And Not IsNothing(geoDef) Then Fieldedit.GeometryDef = geoDef
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log("CreateField,-3566 " & ex.ToString, False)
        End Try

        Return Field
    End Function

    ''' <summary>
    ''' Finds the description for a coded value by comparing the trimmed sValue with each trimmed
    ''' code converted to text. The first match wins. An empty domain or no match gives an empty
    ''' string.
    ''' </summary>
    Public Function DomainGetName(ByVal pDomain As ESRI.ArcGIS.Geodatabase.ICodedValueDomain, ByVal sValue As String) As String
        '20110401
        'return domain name of domain value (sValue)
        ' Get the coded value domain on the specified feature class's field.
        Dim iCodeCount, i As Integer
        Dim sName As String
        sName = ""

        iCodeCount = pDomain.CodeCount
        sValue = Trim(sValue)
        If iCodeCount > 0 Then
            For i = 0 To iCodeCount - 1
                If sValue = Trim(pDomain.Value(i)) Then
                    sName = pDomain.Name(i)
                    Exit For
                End If
            Next i
        End If
        Return sName

    End Function


    ''' <summary>
    ''' Adds a new map to the document and then gives it a map frame on the page layout. The map is
    ''' created, added and named before error handling is switched on, so failures in those steps
    ''' propagate to the caller.
    ''' </summary>
    Public Sub AddNewMap(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByVal sMapName As String)
        'From help (Chapter 1: Layer management, Page 55) 
        Dim pMap As IMap
        Dim pMaps As IMaps

        pMaps = pMxDoc.Maps
        pMap = pMaps.Create()
        pMaps.Add(pMap)
        pMap.Name = sMapName
        pMxDoc.UpdateContents()

        ' Create a map frame, name it, give it an extent
        On Error GoTo ErrorPath
        Dim pElement As IElement
        Dim pElementProps As IElementProperties
        Dim pMapFrame As IMapFrame
        Dim pEnv As IEnvelope
        ' The frame's element name is set to the map name, which is what GetMapElementName and
        ' ElementNameExist later read. The envelope from (0,0) to (5,5) is in page units.
        pMapFrame = New MapFrame
        pMapFrame.Map = pMap
        pElement = pMapFrame
        pElementProps = pElement
        pElementProps.Name = sMapName
        pEnv = New Envelope
        pEnv.PutCoords(0, 0, 5, 5)
        pElement.Geometry = pEnv

        ' Add the map frame to the page
        Dim pGraphicsContainer As IGraphicsContainer
        pGraphicsContainer = CType(pMxDoc.PageLayout, IGraphicsContainer)
        ' The second argument is the z-order position.
        pGraphicsContainer.AddElement(pElement, 0)

        ' Adding a map frame automatically creates a map, which becomes the focus map for the
        ' application, so set it back
        pMxDoc.ActiveView = pMap
        Exit Sub
ErrorPath:
        ShowErrorMsg("ApUtilsGen.AddNewMap")
    End Sub

    ''' <summary>
    ''' Returns True when any map's frame element on the page layout has exactly sName as its
    ''' element name. The comparison is case-sensitive and stops at the first match. A document with
    ''' no maps returns False.
    ''' </summary>
    Public Function ElementNameExist(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByVal sName As String) As Boolean
        Dim pMap As IMap
        Dim pMaps As IMaps
        Dim i As Integer
        Dim iCount As Integer
        Dim bExist As Boolean
        Dim pGC As IGraphicsContainer
        Dim pElementProp As IElementProperties
        'Set a mapFrame element as the active element (based on map name).Then change the name of the corresponding element
        'by adding " (active)" to General tab in Layout element properties to show active name
        'Function below created so that the layout names can be listed
        pGC = CType(pMxDoc.PageLayout, IGraphicsContainer)
        pMaps = pMxDoc.Maps
        iCount = pMaps.Count
        bExist = False
        If iCount > 0 Then
            For i = 0 To iCount - 1
                pMap = pMaps.Item(i)
                pElementProp = CType(pGC.FindFrame(pMap), IElement)
                If sName = pElementProp.Name Then
                    bExist = True
                    Exit For
                End If
            Next i
        End If
        Return bExist

    End Function
    ''' <summary>
    ''' Works in two modes. When pMap is given, sName is ignored and that map's frame element name
    ''' is returned. Otherwise the first map whose name equals sName, ignoring case, and which has a
    ''' frame supplies the element name.
    ''' </summary>
    Public Function GetMapElementName(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByVal sName As String, Optional ByVal pMap As ESRI.ArcGIS.Carto.IMap = Nothing) As String
        Dim pMaps As IMaps
        Dim i As Integer
        Dim iCount As Integer
        Dim sReturn As String
        Dim pGC As IGraphicsContainer
        Dim pMapFrame As IMapFrame
        Dim pElementProp As IElementProperties
        Dim pElement As IElement
        sReturn = ""

        ' Resume Next means a failing call skips its statement instead of raising. The function
        ' then returns whatever sReturn holds, usually an empty string.
        On Error Resume Next
        pGC = CType(pMxDoc.PageLayout, IGraphicsContainer)
        If Not pMap Is Nothing Then
            pMapFrame = CType(pGC.FindFrame(pMap), IMapFrame)
            pElement = CType(pMapFrame, IElement)
            pElementProp = CType(pElement, IElementProperties)
            If Not pElementProp Is Nothing Then
                sReturn = pElementProp.Name
            End If
        Else
            pMaps = pMxDoc.Maps
            iCount = pMaps.Count
            sReturn = ""
            If iCount > 0 Then
                For i = 0 To iCount - 1
                    pMap = pMaps.Item(i)
                    If UCase(pMap.Name) = UCase(sName) Then
                        pMapFrame = CType(pGC.FindFrame(pMap), IMapFrame)
                        ' Maps without a frame on the layout are passed over, and the search
                        ' continues with the next map of the same name.
                        If Not pMapFrame Is Nothing Then
                            pElement = CType(pMapFrame, IElement)
                            pElementProp = CType(pElement, IElementProperties)
                            sReturn = pElementProp.Name
                            Exit For
                        End If
                    End If
                Next i
            End If
        End If
        Return sReturn

    End Function

    ''' <summary>
    ''' Builds a text report with one line per map, for example "Map0 Name=Layers TagName=Frame1".
    ''' Lines are joined by CRLF without a trailing break, and a document without maps gives an
    ''' empty string.
    ''' </summary>
    Public Function GetMapElementNames(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument) As String
        Dim pMap As IMap
        Dim pMaps As IMaps
        Dim i As Integer
        Dim iCount As Integer
        Dim sReturn As String
        Dim pGC As IGraphicsContainer
        Dim pMapFrame As IMapFrame
        Dim pElement As IElement
        Dim pElementProp As IElementProperties
        pGC = CType(pMxDoc.PageLayout, IGraphicsContainer)
        pMaps = pMxDoc.Maps
        iCount = pMaps.Count
        sReturn = ""
        If iCount > 0 Then
            For i = 0 To iCount - 1
                pMap = pMaps.Item(i)
                pMapFrame = CType(pGC.FindFrame(pMap), IMapFrame)
                pElement = CType(pMapFrame, IElement)
                pElementProp = CType(pElement, IElementProperties)
                If i = 0 Then
                    sReturn = "Map" & i & " Name=" & pMap.Name & " TagName=" & pElementProp.Name
                Else
                    sReturn = sReturn & vbCrLf & "Map" & i & " Name=" & pMap.Name & " TagName=" & pElementProp.Name
                End If
            Next i
        End If
        Return sReturn

    End Function

    ''' <summary>
    ''' Finds the first layer whose data source name matches sDataSetNameIn. When WorkspacePath is
    ''' given, the source's workspace path must also match it. Returns Nothing when no layer
    ''' qualifies.
    ''' </summary>
    Public Function GetpLayerByDatasetName(ByRef pMap As ESRI.ArcGIS.Carto.IMap, ByVal sDataSetNameIn As String, Optional ByVal WorkspacePath As String = "") As ESRI.ArcGIS.Carto.ILayer
        Dim sLayerName As String = ""
        Dim pLayer As ESRI.ArcGIS.Carto.ILayer
        Dim pFeatLyr As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer
        Dim iPos As Short
        Dim iNum As Short
        Dim pGrpLyr As ICompositeLayer
        Dim i, iCount As Short
        Dim bExit As Boolean
        Dim pRetLyr As ESRI.ArcGIS.Carto.ILayer
        Dim tinLayer As ITinLayer
        Dim pDS As IDataset
        Dim sDSPath As String
        Dim sDataSetName As String
        Dim bBaseNames As Boolean
        sDSPath = ""
        bBaseNames = True
        ' Resume Next lets a layer that throws while being read, for example through a broken data
        ' source, be passed over instead of ending the search.
        On Error Resume Next
        ' Passing True enumerates layers recursively, so group layers and their contents both come
        ' out of the enumerator.
        Dim pLayers As ESRI.ArcGIS.Carto.IEnumLayer = pMap.Layers(Nothing, True)
        pRetLyr = Nothing
        pLayers.Reset()

        '20090803 modified
        sDataSetNameIn = sDataSetNameIn
        ' bBaseNames is always True here. Both the requested name and each layer's source name are
        ' reduced with GetLayerBaseName and compared in upper case.
        If bBaseNames Then
            sDataSetNameIn = GetLayerBaseName(sDataSetNameIn)
            sDataSetNameIn = Trim(UCase(sDataSetNameIn))
        End If
        WorkspacePath = UCase(WorkspacePath)
        ' For an SDE connection file only the file name is kept, so "C:\CONN\PROD.SDE" becomes
        ' "PROD.SDE" and can then match a workspace path that merely contains it.
        If Microsoft.VisualBasic.Right(WorkspacePath, 4) = ".SDE" Then
            iPos = InStrRev(WorkspacePath, "\")
            If iPos > 0 Then
                WorkspacePath = Microsoft.VisualBasic.Right(WorkspacePath, Len(WorkspacePath) - iPos)
            End If
        End If
        pLayer = pLayers.Next()
        bExit = False
        Do While Not pLayer Is Nothing
            If pLayer.Valid Then
                ' A group layer's direct children are checked right away. Matching in this branch
                ' uses exact base-name equality only; the top-level branch also accepts
                ' HasSameBaseName.
                If TypeOf pLayer Is ESRI.ArcGIS.Carto.IGroupLayer Then
                    pGrpLyr = CType(pLayer, ESRI.ArcGIS.Carto.ICompositeLayer)
                    iCount = pGrpLyr.Count
                    For i = 0 To iCount - 1
                        pLayer = pGrpLyr.Layer(i)
                        If TypeOf pLayer Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                            pFeatLyr = CType(pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
                            If pFeatLyr.Valid Then
                                sLayerName = pFeatLyr.FeatureClass.AliasName
                                pDS = CType(pFeatLyr.FeatureClass, IDataset)
                                sDSPath = pDS.Workspace.PathName
                            End If
                        ElseIf TypeOf pLayer Is ESRI.ArcGIS.Carto.IRasterLayer Then
                            pRasterLayer = CType(pLayer, ESRI.ArcGIS.Carto.IRasterLayer)
                            ' A raster's source is split at the last backslash: "D:\DEM\elev"
                            ' gives the path "D:\DEM\", with its trailing backslash, and the name
                            ' "elev".
                            sLayerName = pRasterLayer.FilePath
                            iPos = InStrRev(sLayerName, "\")
                            If iPos > 0 Then
                                sDSPath = Mid(sLayerName, 1, iPos)
                                sLayerName = Microsoft.VisualBasic.Right(sLayerName, Len(sLayerName) - iPos)
                            End If
                        ElseIf TypeOf pLayer Is ESRI.ArcGIS.Carto.ITinLayer Then
                            tinLayer = CType(pLayer, ESRI.ArcGIS.Carto.ITinLayer)
                            pDS = CType(tinLayer.Dataset, IDataset)
                            sLayerName = pDS.Name
                            sDSPath = pDS.Workspace.PathName
                        End If
                        If bBaseNames Then sLayerName = GetLayerBaseName(sLayerName)
                        If UCase(sLayerName) = sDataSetNameIn Then
                            ' The workspace test passes when the paths are equal or when the
                            ' longer one contains the shorter. For example, "C:\DATA\GIS.MDB"
                            ' contains "GIS.MDB", so they match. An empty WorkspacePath matches on
                            ' the name alone.
                            If Trim(WorkspacePath) <> "" Then
                                If UCase(sDSPath) = UCase(WorkspacePath) Then 'one more check 
                                    pRetLyr = pLayer
                                    bExit = True
                                    Exit For
                                Else
                                    If Microsoft.VisualBasic.Len(sDSPath) > Microsoft.VisualBasic.Len(WorkspacePath) Then
                                        If InStr(UCase(sDSPath), UCase(WorkspacePath)) > 0 Then
                                            pRetLyr = pLayer
                                            bExit = True
                                            Exit For
                                        Else

                                        End If
                                    Else
                                        If InStr(UCase(WorkspacePath), UCase(sDSPath)) > 0 Then
                                            pRetLyr = pLayer
                                            bExit = True
                                            Exit For
                                        Else

                                        End If
                                    End If
                                End If
                            Else
                                pRetLyr = pLayer
                                bExit = True
                                Exit For
                            End If
                        End If
                    Next i
                Else
                    If TypeOf pLayer Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                        pFeatLyr = CType(pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
                        If pFeatLyr.Valid Then
                            pDS = CType(pFeatLyr.FeatureClass, IDataset)
                            sDSPath = pDS.Workspace.PathName
                            sLayerName = pFeatLyr.FeatureClass.AliasName
                        End If
                    ElseIf TypeOf pLayer Is ESRI.ArcGIS.Carto.IRasterLayer Then
                        pRasterLayer = CType(pLayer, ESRI.ArcGIS.Carto.IRasterLayer)
                        sLayerName = pRasterLayer.FilePath
                        iPos = InStrRev(sLayerName, "\")
                        If iPos > 0 Then
                            sDSPath = Mid(sLayerName, 1, iPos)
                            sLayerName = Microsoft.VisualBasic.Right(sLayerName, Len(sLayerName) - iPos)
                        End If
                    ElseIf TypeOf pLayer Is ESRI.ArcGIS.Carto.ITinLayer Then
                        tinLayer = CType(pLayer, ESRI.ArcGIS.Carto.ITinLayer)
                        pDS = CType(tinLayer.Dataset, IDataset)
                        sLayerName = pDS.Name
                        sDSPath = pDS.Workspace.PathName
                    End If
                    If bBaseNames Then sLayerName = GetLayerBaseName(sLayerName)

                    If UCase(sLayerName) = UCase(sDataSetNameIn) Or HasSameBaseName(sLayerName, sDataSetNameIn) Then
                        If Trim(WorkspacePath) <> "" Then
                            If UCase(sDSPath) = UCase(WorkspacePath) Then
                                pRetLyr = pLayer
                            Else
                                If Microsoft.VisualBasic.Len(sDSPath) > Microsoft.VisualBasic.Len(WorkspacePath) Then
                                    If InStr(UCase(sDSPath), UCase(WorkspacePath)) > 0 Then
                                        pRetLyr = pLayer
                                    Else
                                    End If
                                Else
                                    If InStr(UCase(WorkspacePath), UCase(sDSPath)) > 0 Then
                                        pRetLyr = pLayer
                                    Else
                                    End If
                                End If
                            End If

                        Else
                            pRetLyr = pLayer
                        End If
                        If Not pRetLyr Is Nothing Then
                            bExit = True
                            Exit Do
                        End If
                    End If
                End If
            End If

            ' bExit carries a match found inside a group out of the For loop so that the outer
            ' enumeration stops too.
            If bExit Then Exit Do
            pLayer = pLayers.Next()
        Loop

        Return pRetLyr
    End Function

    ''' <summary>
    ''' Returns the position of the first top-level layer whose name equals sLayerName, optionally
    ''' ignoring case, or -1 when there is none. Layers inside groups are not searched.
    ''' </summary>
    Public Function GetLayerIndex(ByRef pMap As ESRI.ArcGIS.Carto.IMap, ByVal sLayerName As String, ByVal bCaseSensitive As Boolean) As Short
        Dim i As Short
        Dim s As String
        Dim iNum As Short
        iNum = -1
        If Not bCaseSensitive Then sLayerName = UCase(sLayerName)

        For i = 0 To pMap.LayerCount - 1
            s = pMap.Layer(i).Name
            If bCaseSensitive = False Then s = UCase(s)
            If s = sLayerName Then
                iNum = i
                Exit For
            End If
        Next i
        Return iNum

    End Function

    ''' <summary>
    ''' Makes the first top-level layer named exactly sLayerName the editor's current target layer,
    ''' using the given subtype. A non-editable layer produces a message. When no layer has that
    ''' name, nothing happens.
    ''' </summary>
    Public Sub SetEditLayerByName(ByRef pEditor As ESRI.ArcGIS.Editor.IEditor, ByVal sLayerName As String, ByVal iSubType As Integer)
        Dim i As Short
        Dim pEditLayer As ESRI.ArcGIS.Editor.IEditLayers
        Dim pFeatLyr As ESRI.ArcGIS.Carto.IFeatureLayer
        pEditLayer = CType(pEditor, ESRI.ArcGIS.Editor.IEditLayers)        'Get EditLayers from editor
        With pEditor.Map
            For i = 0 To .LayerCount - 1
                If .Layer(i).Name = sLayerName Then
                    If pEditLayer.IsEditable(.Layer(i)) Then
                        ' The layer is cast to IFeatureLayer because SetCurrentLayer requires one.
                        pFeatLyr = CType(.Layer(i), ESRI.ArcGIS.Carto.IFeatureLayer)
                        pEditLayer.SetCurrentLayer(pFeatLyr, iSubType)
                    Else
                        MsgBox("This layer is not editable")
                    End If
                    Exit For
                End If
            Next i
        End With
    End Sub
    ' Performs and returns a spatial query
    Public Function SpatialQuery(ByRef pFeatureClassIN As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByRef searchGeometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal spatialRelation As esriSpatialRelEnum, Optional ByVal whereClause As String = "") As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        '20100321 modified: faster implementation
        Dim pFeatureCursor As IFeatureCursor = Nothing
        ' Any exception leaves pFeatureCursor as Nothing, so the caller receives Nothing instead
        ' of an error.
        Try

            Dim pSpatialFilter As ISpatialFilter = New SpatialFilter()

            pSpatialFilter.Geometry = searchGeometry
            Dim fieldName As String = pFeatureClassIN.ShapeFieldName
            ' The filter applies searchGeometry to the class's own shape field. An empty
            ' whereClause adds no attribute condition.
            pSpatialFilter.GeometryField = fieldName
            '20101123 corrected spatial filter
            'spatialRelation rather than relation
            pSpatialFilter.SpatialRel = spatialRelation
            '20130130 modified: set where filter
            pSpatialFilter.WhereClause = whereClause
            ' False requests a non-recycling cursor, so each feature returned is its own object
            ' and can be kept after the cursor moves on.
            pFeatureCursor = pFeatureClassIN.Search(pSpatialFilter, False)
            Return pFeatureCursor
        Catch ex As Exception

        End Try

    End Function

#End Region 'end basic


End Class
End Namespace
