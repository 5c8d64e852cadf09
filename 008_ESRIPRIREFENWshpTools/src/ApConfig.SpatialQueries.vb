' Gathers shared, stateless ArcObjects helpers that find layers, tables, object classes and
' subtypes, run spatial queries, manage map selections and graphics elements, build rectangular
' polygons and turn a step between two points into an eight-direction flow code. Several helpers
' create COM objects by CLSID through Activator and cast them to the ArcObjects type they need.
' The selection builders put their temporary selections in the default scratch workspace. Most
' failures are caught inside each method and reported through its return value: an empty string
' versus exception text, Nothing, False, -1 or a logged message. Selection sets from
' GetSelectionFeatureLayer and SpatialQuery can be passed on to ReAssignSelectionSet and
' SpatialQueryFromSelectionSet.
Imports System.IO
Imports System
Imports System.Data
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Math

''' <summary>
''' ApConfig class holds major GIS extension attributes and commonn function
''' </summary>
''' <remarks></remarks>
Partial Public Class ApConfig
    Inherits ApConfigWork
    ''' <summary>
    ''' Gives the caller a cursor over the layer's current selection, or over every feature when
    ''' nothing is selected, so later code can treat no selection as the whole layer. In the empty
    ''' case it selects all features as an ID set in the default scratch workspace, counts with
    ''' RowCount(Nothing) and sets selectedAll. Otherwise it reuses the existing set and its Count.
    ''' Results come back through the ByRef arguments. The return value is "" on success or the
    ''' exception text, and after a failure the ByRef values may be only partly set.
    ''' </summary>
    Public Shared Function GetSelectionFeatureLayer(ByVal featureLayer As IFeatureLayer, ByRef featureCursor As IFeatureCursor, ByRef selCount As Long, Optional ByRef selectionSet As ISelectionSet = Nothing, Optional ByRef selectedAll As Boolean = False) As String
        Dim featureClass As IFeatureClass
        Dim featureSelection As IFeatureSelection
        Dim table As ITable
        Dim workspace As IWorkspace
        Dim scratchWorkspaceFactory As IScratchWorkspaceFactory
        Dim factoryType As Type
        Dim returnMsg As String = ""
        Try

            featureClass = featureLayer.FeatureClass
            ' This assignment is an implicit interface cast: a layer that does not implement
            ' IFeatureSelection raises here, and the error text is returned.
            featureSelection = featureLayer
            selectionSet = featureSelection.SelectionSet
            Dim selCrs As ICursor
            If selectionSet.Count = 0 Then
                factoryType = Type.GetTypeFromCLSID(New Guid("06DC8E4C-951C-11D2-AE75-080009EC732A"))
                scratchWorkspaceFactory = CType(Activator.CreateInstance(factoryType), IScratchWorkspaceFactory)
                workspace = scratchWorkspaceFactory.DefaultScratchWorkspace
                ' A null filter selects every feature, and the ID-set selection type keeps only
                ' object IDs.
                selectionSet = featureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, workspace)
                ' False asks for a non-recycling cursor, so each fetched row is its own object and
                ' can be kept after the next fetch.
                selectionSet.Search(Nothing, False, selCrs)
                featureCursor = selCrs
                table = featureClass
                ' This counts the whole class rather than the new selection set; with no filter,
                ' both cover every feature.
                selCount = table.RowCount(Nothing)
                selectedAll = True
            Else
                selectionSet.Search(Nothing, False, selCrs)
                featureCursor = selCrs
                selCount = selectionSet.Count
            End If

            Return returnMsg
        Catch ex As Exception
            Return ex.ToString
        Finally

        End Try
        Return returnMsg


    End Function
    ''' <summary>
    ''' Replaces the layer's selection with the given set, then raises SelectionChanged through the
    ''' map's ISelectionEvents interface so that map selection listeners are told of the change.
    ''' Returns True, or False if either cast or call fails.
    ''' </summary>
    Public Shared Function ReAssignSelectionSet(ByVal map As IMap, ByVal featureLayer As IFeatureLayer, ByVal selectionset As ISelectionSet) As Boolean
        Try
            Dim fSel As IFeatureSelection = featureLayer
            fSel.SelectionSet = selectionset
            Dim selEvent As ISelectionEvents = map
            selEvent.SelectionChanged()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Deletes every element whose Name matches, ignoring case through UCase, and returns how many
    ''' were removed. After each deletion the container is reset and the scan restarts from the
    ''' first element, so the enumerator never continues past a removed element; with three matches
    ''' the list is walked from the start up to four times. On an exception the count so far is
    ''' returned negated, e.g. -2 after two deletions. A failure before any deletion returns 0, the
    ''' same as no match.
    ''' </summary>
    Public Shared Function DeleteElementsByName(ByVal graphContainer As IGraphicsContainer, ByVal name As String) As Integer
        Dim deleted As Integer
        Try
            deleted = 0
            graphContainer.Reset()
            Dim pElement As IElement
            pElement = graphContainer.Next
            Do While Not pElement Is Nothing
                Dim iEleProp As IElementProperties = pElement
                If UCase(iEleProp.Name) = UCase(name) Then
                    graphContainer.DeleteElement(pElement)
                    deleted = deleted + 1
                    graphContainer.Reset()
                End If
                pElement = graphContainer.Next
            Loop
            Return deleted
        Catch ex As Exception
            Return -1 * deleted
        End Try
    End Function
    ''' <summary>
    ''' Sets the element's Name so that DeleteElementsByName can later find it. Returns "" on
    ''' success or the exception text, for example when the element does not implement
    ''' IElementProperties.
    ''' </summary>
    Public Shared Function SetElementName(ByVal element As IElement, ByVal name As String) As String
        Dim iEleProp As IElementProperties
        Dim returnMsg As String = ""
        Try
            iEleProp = element
            iEleProp.Name = name
        Catch ex As Exception
            returnMsg = ex.ToString
            Return returnMsg
        End Try
        Return returnMsg
    End Function
    ''' <summary>
    ''' Runs a spatial search of the class against the geometry on the class's own shape field. It
    ''' returns a non-recycling feature cursor and passes the number of matches back through
    ''' featureCount. The count is a second query with the same filter, so the data is evaluated
    ''' twice. On any error the returned cursor is Nothing, and featureCount keeps the value it had
    ''' before the call.
    ''' </summary>
    Public Shared Function SpatialQuery(ByRef featureClass As IFeatureClass, ByRef geometry As IGeometry, ByVal SpatialRelation As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum, ByRef featureCount As Long) As IFeatureCursor
        Dim spatialFilter As ISpatialFilter
        Dim factoryType As Type
        Dim returnFeatureCursor As IFeatureCursor = Nothing
        Dim returnValue As IFeatureCursor
        Try
            factoryType = Type.GetTypeFromCLSID(New Guid("FDFEBD96-ED75-11D0-9A95-080009EC734B"))
            ' The COM object created from the CLSID is cast to SpatialFilter and held through
            ' ISpatialFilter.
            spatialFilter = CType(Activator.CreateInstance(factoryType), SpatialFilter)
            With spatialFilter
                .Geometry = geometry
                .GeometryField = featureClass.ShapeFieldName
                .SpatialRel = SpatialRelation
            End With
            returnFeatureCursor = featureClass.Search(spatialFilter, False)
            featureCount = featureClass.FeatureCount(spatialFilter)
            returnValue = returnFeatureCursor
        Catch ex As Exception
            returnValue = Nothing
            returnFeatureCursor = Nothing
        Finally
            spatialFilter = Nothing
        End Try
        Return returnFeatureCursor
    End Function
    ''' <summary>
    ''' Overload without the count argument. It returns the matches as a selection set built in the
    ''' default scratch workspace instead of a cursor. The set can be reassigned to a layer with
    ''' ReAssignSelectionSet or searched again with SpatialQueryFromSelectionSet. Returns Nothing on
    ''' any error.
    ''' </summary>
    Public Shared Function SpatialQuery(ByRef featureClass As IFeatureClass, ByRef geometry As IGeometry, ByVal SpatialRelation As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum) As ISelectionSet
        Dim spatialFilter As ISpatialFilter
        Dim pUid As UID
        Dim factoryType As Type
        Dim returnSelectionSet As ISelectionSet
        Try
            factoryType = Type.GetTypeFromCLSID(New Guid("FDFEBD96-ED75-11D0-9A95-080009EC734B")) 'CLSID of a spatial filter
            spatialFilter = CType(Activator.CreateInstance(factoryType), SpatialFilter)
            With spatialFilter
                .Geometry = geometry
                .GeometryField = featureClass.ShapeFieldName
                .SpatialRel = SpatialRelation
            End With
            'the use situation during the spatial query, the spatial filter(i.e. boundry) would be smaller the feature class
            'so the Shape field would not save to temporary DB file


            Dim workspace As IWorkspace
            Dim scratchWorkspaceFactory As IScratchWorkspaceFactory
            factoryType = Type.GetTypeFromCLSID(New Guid("06DC8E4C-951C-11D2-AE75-080009EC732A"))
            scratchWorkspaceFactory = CType(Activator.CreateInstance(factoryType), IScratchWorkspaceFactory)
            workspace = scratchWorkspaceFactory.DefaultScratchWorkspace


            ' The selection is tied to the scratch workspace obtained above, which holds the
            ' temporary selection.
            returnSelectionSet = featureClass.Select(spatialFilter, 0, esriSelectionOption.esriSelectionOptionNormal, workspace)
        Catch ex As Exception
            returnSelectionSet = Nothing
        Finally
            spatialFilter = Nothing
            pUid = Nothing
        End Try
        Return returnSelectionSet
    End Function
    ''' <summary>
    ''' Narrows an existing selection set to the rows that meet the spatial relation with the
    ''' geometry, and returns a non-recycling cursor over them, or Nothing on error. Unlike
    ''' SpatialQuery, the geometry field name is fixed here, so the class behind the selection is
    ''' expected to store its shapes in a field named SHAPE.
    ''' </summary>
    Public Shared Function SpatialQueryFromSelectionSet(ByVal selectionSet As ISelectionSet, ByVal geometry As IGeometry, ByVal SpatialRelation As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum) As IFeatureCursor
        Dim spatialFilter As ISpatialFilter
        Dim factoryType As Type
        Dim returnFeatureCursor As IFeatureCursor = Nothing
        Try
            factoryType = Type.GetTypeFromCLSID(New Guid("FDFEBD96-ED75-11D0-9A95-080009EC734B"))
            spatialFilter = CType(Activator.CreateInstance(factoryType), SpatialFilter)
            With spatialFilter
                .Geometry = geometry
                .GeometryField = "SHAPE"
                .SpatialRel = SpatialRelation
            End With
            selectionSet.Search(spatialFilter, False, returnFeatureCursor)
            Return returnFeatureCursor
        Catch ex As Exception
            Return Nothing
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Looks up a subtype code by name, ignoring case, so "Residential" matches "RESIDENTIAL".
    ''' IEnumSubtype.Next returns the name and passes the code back through its argument, and an
    ''' empty name ends the enumeration. Returns -1 when no name matches, when there are no
    ''' subtypes, or when the enumeration fails.
    ''' </summary>
    Public Shared Function ReturnSubTypeCode(ByVal subTypes As ISubtypes, ByVal subTypeName As String) As Long
        Dim pEnumSubTypes As IEnumSubtype
        Dim sName As String
        Dim nextSubTypeCode As Long
        Dim subTypeFound As Boolean = False
        Try
            pEnumSubTypes = subTypes.Subtypes
            sName = pEnumSubTypes.Next(nextSubTypeCode)
            Do While Len(sName) > 0
                If StrComp(subTypeName, sName, CompareMethod.Text) = 0 Then
                    subTypeFound = True
                    Return nextSubTypeCode
                End If
                sName = pEnumSubTypes.Next(nextSubTypeCode)
            Loop
            If Not subTypeFound Then
                Return -1
            End If
        Catch ex As Exception
            Return -1
        Finally

        End Try
        Return -1
    End Function
    ''' <summary>
    ''' Reverse of ReturnSubTypeCode: walks the same enumeration and returns the name of the first
    ''' subtype whose code equals subTypeCode. Returns "" when none matches or the call fails.
    ''' Because an empty name ends the loop, "" never stands for a real subtype.
    ''' </summary>
    Public Shared Function ReturnSubTypeName(ByVal subTypes As ISubtypes, ByVal subTypeCode As Long) As String
        Dim pEnumSubTypes As IEnumSubtype
        Dim sName As String
        Dim nextSubTypeCode As Long
        Dim subTypeFound As Boolean = False
        Dim subTypeName As String = ""
        Try
            pEnumSubTypes = subTypes.Subtypes
            sName = pEnumSubTypes.Next(nextSubTypeCode)
            Do While Len(sName) > 0
                If nextSubTypeCode = subTypeCode Then
                    subTypeFound = True
                    subTypeName = sName
                    Exit Do
                End If
                sName = pEnumSubTypes.Next(nextSubTypeCode)
            Loop
            If Not subTypeFound Then
                subTypeName = ""
            End If
        Catch ex As Exception
            Return ""
        Finally

        End Try
        Return subTypeName
    End Function
    ''' <summary>
    ''' Resolves sTblName against the layer list by trying name, then tag name, then alias name,
    ''' stopping at the first hit. A match that has no pLayer yields its pTable. A match with a
    ''' feature layer yields that layer's feature class used as a table. No match, or a swallowed
    ''' exception, gives Nothing.
    ''' </summary>
    Public Shared Function GetTableFromApLayers(ByVal cApLayers As ApLayers, ByVal sTblName As String) As ITable
        Dim tApLayer As ApLayer
        Dim fLayer As IFeatureLayer
        Dim pTable As ITable = Nothing
        Try
            tApLayer = cApLayers.GetApLayerByName(sTblName)
            If tApLayer Is Nothing Then
                tApLayer = cApLayers.GetApLayerByTagName(sTblName)
            End If
            If tApLayer Is Nothing Then
                tApLayer = cApLayers.GetApLayerByAliasName(sTblName)
            End If
            If Not tApLayer Is Nothing Then
                If tApLayer.pLayer Is Nothing Then
                    pTable = tApLayer.pTable
                Else
                    fLayer = tApLayer.pLayer
                    ' The assignment relies on IFeatureClass also implementing ITable.
                    pTable = fLayer.FeatureClass
                End If
            End If
        Catch ex As Exception

        End Try
        Return pTable
    End Function
    ''' <summary>
    ''' Builds an axis-aligned rectangle from its bounds as a polygon with five vertices, the last
    ''' repeating the first to close the ring. The points run clockwise when Y grows upward: for
    ''' bounds 0, 0, 10, 5 the vertices are (0,0), (0,5), (10,5), (10,0), (0,0). If exactly one pair
    ''' of bounds is passed with minimum above maximum, the same corners come out counterclockwise.
    ''' </summary>
    Public Shared Function MakePolygon(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double) As IGeometry
        Dim pPointCollection As IPointCollection
        Dim factoryType As Type
        factoryType = Type.GetTypeFromCLSID(New Guid("00A5CB42-52DA-11D0-A8F2-00608C85EDE5"))
        pPointCollection = CType(Activator.CreateInstance(factoryType), ESRI.ArcGIS.Geometry.Polygon)

        Dim p1 As IPoint
        Dim p2 As IPoint
        Dim p3 As IPoint
        Dim p4 As IPoint

        factoryType = Type.GetTypeFromCLSID(New Guid("00A5CB41-52DA-11D0-A8F2-00608C85EDE5"))
        p1 = CType(Activator.CreateInstance(factoryType), ESRI.ArcGIS.Geometry.Point)
        factoryType = Type.GetTypeFromCLSID(New Guid("00A5CB41-52DA-11D0-A8F2-00608C85EDE5"))
        p2 = CType(Activator.CreateInstance(factoryType), ESRI.ArcGIS.Geometry.Point)
        factoryType = Type.GetTypeFromCLSID(New Guid("00A5CB41-52DA-11D0-A8F2-00608C85EDE5"))
        p3 = CType(Activator.CreateInstance(factoryType), ESRI.ArcGIS.Geometry.Point)
        factoryType = Type.GetTypeFromCLSID(New Guid("00A5CB41-52DA-11D0-A8F2-00608C85EDE5"))
        p4 = CType(Activator.CreateInstance(factoryType), ESRI.ArcGIS.Geometry.Point)
        p1.PutCoords(xMin, yMin)
        p2.PutCoords(xMin, yMax)
        p3.PutCoords(xMax, yMax)
        p4.PutCoords(xMax, yMin)
        pPointCollection.AddPoint(p1)
        pPointCollection.AddPoint(p2)
        pPointCollection.AddPoint(p3)
        pPointCollection.AddPoint(p4)
        pPointCollection.AddPoint(p1)
        Return pPointCollection
    End Function
    ''' <summary>
    ''' Same ring construction for four given corners. They are taken in the order passed and closed
    ''' by adding p1 again, so the caller controls both the shape and the winding.
    ''' </summary>
    Public Shared Function MakePolygon(ByVal p1 As IPoint, ByVal p2 As IPoint, ByVal p3 As IPoint, ByVal p4 As IPoint) As IGeometry
        Dim pPointCollection As IPointCollection
        Dim factoryType As Type
        factoryType = Type.GetTypeFromCLSID(New Guid("00A5CB42-52DA-11D0-A8F2-00608C85EDE5"))
        pPointCollection = CType(Activator.CreateInstance(factoryType), ESRI.ArcGIS.Geometry.Polygon)
        pPointCollection.AddPoint(p1)
        pPointCollection.AddPoint(p2)
        pPointCollection.AddPoint(p3)
        pPointCollection.AddPoint(p4)
        pPointCollection.AddPoint(p1)
        Return pPointCollection
    End Function
    ''' <summary>
    ''' Finds the single feature layer whose class alias name, after its last dot, equals
    ''' sLayerDatabaseName, ignoring case; an alias of OWNER.PARCELS matches PARCELS. Top-level
    ''' layers and the direct children of each group layer are checked, but not layers inside nested
    ''' groups. A second match stops the search, shows a message and returns Nothing. No match also
    ''' returns Nothing, as does any exception, which is written to the log first.
    ''' </summary>
    Public Shared Function ReturnFeatureLayerByDatabaseName(ByVal map As IMap, ByVal sLayerDatabaseName As String) As IFeatureLayer
        Dim nElement As Integer
        Dim nLayerCnt As Integer
        Dim cLayerNameSplit As Integer
        Dim compLayer As ICompositeLayer
        Dim cFeatLayer As IFeatureLayer
        Dim pFClass As IFeatureClass
        Dim pFeatLayer As IFeatureLayer = Nothing
        Dim groupLayer As IGroupLayer
        Dim i As Integer
        Dim j As Integer
        Dim pLayer As ILayer
        Dim sLayerNameArr() As String
        Dim nCount As Integer


        Try
            For i = 0 To map.LayerCount - 1
                pLayer = map.Layer(i)
                If TypeOf pLayer Is IGroupLayer Then
                    groupLayer = pLayer
                    compLayer = groupLayer
                    For j = 0 To compLayer.Count - 1
                        If TypeOf compLayer.Layer(j) Is IFeatureLayer Then
                            cFeatLayer = compLayer.Layer(j)
                            pFClass = cFeatLayer.FeatureClass

                            If Not pFClass Is Nothing Then
                                sLayerNameArr = pFClass.AliasName.Split(".")
                                cLayerNameSplit = sLayerNameArr.GetLength(0) - 1
                                If StrComp(sLayerNameArr(cLayerNameSplit), sLayerDatabaseName, CompareMethod.Text) = 0 Then
                                    pFeatLayer = cFeatLayer
                                    nCount = nCount + 1
                                    ' This Exit For leaves only the child loop; the check that
                                    ' follows the group block then ends the outer loop.
                                    If nCount > 1 Then Exit For
                                End If
                            End If
                        End If
                    Next j
                End If
                ' A group's children are checked before the search moves on to later top-level
                ' layers. A second match ends the search.
                If nCount > 1 Then
                    Exit For
                End If
                If TypeOf pLayer Is IFeatureLayer Then
                    cFeatLayer = pLayer
                    pFClass = cFeatLayer.FeatureClass

                    If Not pFClass Is Nothing Then
                        sLayerNameArr = pFClass.AliasName.Split(".")
                        cLayerNameSplit = sLayerNameArr.GetLength(0) - 1
                        If StrComp(sLayerNameArr(cLayerNameSplit), sLayerDatabaseName, CompareMethod.Text) = 0 Then
                            pFeatLayer = cFeatLayer
                            nCount = nCount + 1
                            If nCount > 1 Then Exit For
                        End If
                    End If
                End If
            Next i

            If nCount > 1 Then
                ApConfigBasic.ShowMsg("More than one layer with same feature class name found in the map. Please remove the layer(s) and try again!", MsgBoxStyle.Information, "ReturnFeatureLayerByDatabaseName", False, -1)
                pFeatLayer = Nothing
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, True)
            pFeatLayer = Nothing
        Finally

        End Try
        Return pFeatLayer
    End Function
    ''' <summary>
    ''' Open a feature class in workspace regardless whether the feature class
    ''' is standalone or under a feature dataset.
    ''' </summary>
    ''' <param name="workspace"></param>
    ''' <param name="featureClassName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function OpenObjectClass(ByVal workspace As IWorkspace, ByVal featureClassName As String) As IObjectClass
        ' The first pass looks inside every feature dataset, and the second pass runs only when
        ' nothing was found and checks top-level datasets of any type. Names are compared by their
        ' last dot-separated part, ignoring case. A match counts only if the dataset implements
        ' IObjectClass, so tables qualify as well as feature classes. Returns Nothing on no match
        ' or on error, which is logged.
        Dim pDatasetName, pSubDatasetName As IDataset
        Dim pEnumDatasetName, pEnumSubDatasetName As IEnumDataset
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim aryCatalogName() As String
        Dim pObjClass As IObjectClass = Nothing
        Dim slen As Integer

        Try
            pFeatureWorkspace = workspace
            pEnumDatasetName = workspace.Datasets(esriDatasetType.esriDTFeatureDataset)
            pDatasetName = pEnumDatasetName.Next
            Do While Not pDatasetName Is Nothing
                pEnumSubDatasetName = pDatasetName.Subsets
                pSubDatasetName = pEnumSubDatasetName.Next
                Do While Not pSubDatasetName Is Nothing
                    aryCatalogName = pSubDatasetName.Name.Split(".")
                    slen = aryCatalogName.Length
                    If StrComp(featureClassName, aryCatalogName(slen - 1), CompareMethod.Text) = 0 Then
                        If TypeOf pSubDatasetName Is IObjectClass Then
                            pObjClass = pSubDatasetName
                            ' Exit Do leaves only the subset loop, and the outer loop keeps
                            ' scanning later feature datasets. When several of them hold a
                            ' matching class, the last one found is returned.
                            Exit Do
                        End If
                    End If
                    pSubDatasetName = pEnumSubDatasetName.Next
                Loop
                pDatasetName = pEnumDatasetName.Next
            Loop

            If pObjClass Is Nothing Then
                ' esriDTAny lists the workspace's top-level datasets; classes inside feature
                ' datasets were covered by the first pass.
                pEnumDatasetName = workspace.Datasets(esriDatasetType.esriDTAny)
                pDatasetName = pEnumDatasetName.Next
                Do While Not pDatasetName Is Nothing
                    aryCatalogName = pDatasetName.Name.Split(".")
                    slen = aryCatalogName.Length
                    If StrComp(featureClassName, aryCatalogName(slen - 1), CompareMethod.Text) = 0 Then
                        If TypeOf pDatasetName Is IObjectClass Then
                            pObjClass = pDatasetName
                            Exit Do
                        End If
                    End If
                    pDatasetName = pEnumDatasetName.Next
                Loop
            End If

        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString, True)
            pObjClass = Nothing
        Finally

        End Try
        Return pObjClass
    End Function
    ''' <summary>
    ''' Converts the step from pPoint to pPointNext into an eight-direction flow code and passes
    ''' back its angle alpha in radians, measured counterclockwise from the positive X axis between
    ''' 0 and 2π. The codes double going clockwise from east: 1 east, 2 southeast, 4 south, 8
    ''' southwest, 16 west, 32 northwest, 64 north, 128 northeast. Each code covers a π/4 sector
    ''' centred on its direction. Equal points give 255 with alpha set to -π. Any exception is
    ''' swallowed, and the function then returns 0.
    ''' </summary>
    Public Shared Function GetFlowDir8(ByVal pPoint As IPoint, ByVal pPointNext As IPoint, ByRef alpha As Double, ByVal cellSize As Double) As Integer

        Dim deltaY As Double
        Dim deltaX As Double
        Dim ZeroDistance As Double
        Dim Epsilon As Double
        Dim Eps As Double = 0.000001


        deltaY = (pPointNext.Y - pPoint.Y)
        deltaX = (pPointNext.X - pPoint.X)

        ' Coordinate differences no larger than a ten-thousandth of the cell size count as zero,
        ' e.g. 0.003 for 30-unit cells. Without a positive cell size the threshold is 0.000001.
        If cellSize > 0.0 Then
            ZeroDistance = cellSize / 10000
        Else
            ZeroDistance = Eps
        End If

        Try
            If (deltaX) = 0 And deltaY = 0 Then
                GetFlowDir8 = 255
                alpha = -Math.PI
                Exit Function
            End If
            ' A near-zero X difference is treated as due north or due south, so deltaY alone picks
            ' π/2 or 3π/2. The Y test below does the same for due east or due west.
            If Abs((deltaX)) <= ZeroDistance Then
                If deltaY > 0 Then
                    alpha = Math.PI / 2
                Else
                    alpha = Math.PI * 3 / 2
                End If
            Else
                If Abs((deltaY)) <= ZeroDistance Then
                    If deltaX > 0 Then
                        alpha = 0
                    Else
                        alpha = Math.PI
                    End If
                Else
                    ' Acos gives an angle from 0 to π using the X difference over the distance, so
                    ' it cannot tell up from down; a negative deltaY mirrors the angle to 2π -
                    ' alpha. For a step of (1, -1), Acos gives π/4, which is mirrored to 7π/4;
                    ' that falls in the 13π/8 to 15π/8 sector and returns 2.
                    alpha = Acos((pPointNext.X - pPoint.X) / Sqrt((pPointNext.X - pPoint.X) * (pPointNext.X - pPoint.X) + (pPointNext.Y - pPoint.Y) * (pPointNext.Y - pPoint.Y)))
                    If deltaY < 0 Then
                        If deltaX < 0 Then
                            alpha = 2 * Math.PI - alpha
                        Else
                            alpha = 2 * Math.PI - alpha
                        End If
                    End If
                End If
            End If
            'Angle 2
            ' value e.g. for angle 2 +/- Math.PI / 8
            Epsilon = Math.PI / 8
            ' The east sector straddles 0, so it is tested as two ranges. A step of (1, 1) gives
            ' π/4 and falls through to the next test, which returns 128.
            If (alpha >= 0 And alpha < Math.PI * 1 / 8) Or alpha > Math.PI * 15 / 8 Then
                Return 1
            End If
            'Angle 1
            If alpha >= Math.PI * 1 / 8 And alpha < Math.PI * 3 / 8 Then
                Return 128
            End If
            'Angle 0
            If alpha >= Math.PI * 3 / 8 And alpha < Math.PI * 5 / 8 Then
                Return 64
            End If
            'Angle 7
            If alpha >= Math.PI * 5 / 8 And alpha < Math.PI * 7 / 8 Then
                Return 32
            End If
            'Angle 6
            If alpha >= Math.PI * 7 / 8 And alpha < Math.PI * 9 / 8 Then
                Return 16
            End If
            'Angle 5
            If alpha >= Math.PI * 9 / 8 And alpha < Math.PI * 11 / 8 Then
                Return 8
            End If
            'Angle 4
            If alpha >= Math.PI * 11 / 8 And alpha < Math.PI * 13 / 8 Then
                Return 4
            End If
            'Angle 3
            If alpha >= Math.PI * 13 / 8 And alpha < Math.PI * 15 / 8 Then
                Return 2
            End If

        Catch ex As Exception

        End Try
    End Function
End Class
