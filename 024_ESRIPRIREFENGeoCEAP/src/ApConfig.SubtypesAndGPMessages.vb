' Shared helpers for the ArcGIS-based configuration class. They run spatial queries on selection
' sets, translate between subtype codes and names, and find tables or object classes by name. They
' also build rectangle polygons, derive an 8-direction flow code from two points, open a layer or
' table for an ApLayer from a data path, and read raster cell size. Messages go either to
' geoprocessing message objects or to the progress manager, and then to the log. Many of these
' methods catch exceptions and return a neutral value (Nothing, -1, "" or 0) instead of throwing,
' so callers must check results.
Imports System.Object
Imports System.IO
Imports System.Runtime.CompilerServices

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ApConfig
    Inherits ApFramework.ApConfigWork

#Region " utility function "


    ''' <summary>
    ''' applies to feature class
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function SpatialQueryFromSelectionSet(ByVal selectionSet As ISelectionSet, ByVal geometry As IGeometry, ByVal SpatialRelation As esriSpatialRelEnum) As IFeatureCursor
        ' The filter always targets a geometry field literally named "SHAPE", so a feature class
        ' whose shape field has another name will not be queried as intended.
        Dim spatialFilter As ISpatialFilter

        SpatialQueryFromSelectionSet = Nothing
        Try
            spatialFilter = New SpatialFilter
            spatialFilter.Geometry = geometry
            spatialFilter.GeometryField = "SHAPE"
            spatialFilter.SpatialRel = SpatialRelation

            ' The cursor comes back through Search's output argument, which here is the function's
            ' own return variable. Passing False asks for a non-recycling cursor, so each fetched
            ' feature is a separate object the caller may keep.
            selectionSet.Search(spatialFilter, False, SpatialQueryFromSelectionSet)

        Catch ex As Exception
            ' Any exception from building the filter or searching leaves the result Nothing, so
            ' callers must test the cursor before using it.
            SpatialQueryFromSelectionSet = Nothing
        End Try

    End Function


    '' get the subtype code from the subtype name
    Public Shared Function ReturnSubTypeCode(ByVal subTypes As ISubtypes, ByVal subTypeName As String) As Long
        ' IEnumSubtype.Next returns a subtype name and writes that subtype's code into i by
        ' reference. The loop therefore stops at the first name that matches case-insensitively.
        ' For example, with subtypes 1 "Pipe" and 2 "Valve", asking for "valve" returns 2.
        Dim i As Long
        Dim strname As String
        Dim enumSub As IEnumSubtype
        Dim bFound As Boolean = False

        Try
            enumSub = subTypes.Subtypes
            strname = enumSub.Next(i)

            ' An empty or Nothing name from Next marks the end of the enumeration, because Len
            ' treats Nothing as length 0.
            While Len(strname) > 0
                If StrComp(subTypeName, strname, CompareMethod.Text) = 0 Then
                    bFound = True
                    Return i
                End If
                strname = enumSub.Next(i)
            End While
            ' Reaching this line means no name matched, since a match returns directly; -1 is the
            ' "not found" code, and exceptions also return -1.
            If bFound = False Then Return -1

        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Walks the same enumeration as ReturnSubTypeCode but matches on the code that Next writes
    ''' into i. It returns that subtype's name, or "" when the code is absent or the enumeration
    ''' fails.
    ''' </summary>
    Public Shared Function ReturnSubTypeName(ByVal subTypes As ISubtypes, ByVal subTypeCode As Long) As String
        Dim i As Long
        Dim strname As String = ""
        Dim enumSub As IEnumSubtype
        Dim bFound As Boolean = False

        Try
            enumSub = subTypes.Subtypes
            strname = enumSub.Next(i)

            While Len(strname) > 0
                If i = subTypeCode Then
                    bFound = True
                    strname = strname
                    Return strname
                End If
                strname = enumSub.Next(i)
            End While

            If bFound = False Then strname = ""
            Return strname
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Looks the ApLayer up by name, then by tag name, then by alias; the first lookup that returns
    ''' something wins.
    ''' </summary>
    Public Shared Function GetTableFromApLayers(ByVal cApLayers As ApLayers, ByVal sTblName As String) As ITable
        Dim oMyApLayer As ApLayer
        Dim pTable As ITable = Nothing

        Try
            oMyApLayer = cApLayers.GetApLayerByName(sTblName)
            If oMyApLayer Is Nothing Then
                oMyApLayer = cApLayers.GetApLayerByTagName(sTblName)
            End If
            If oMyApLayer Is Nothing Then
                oMyApLayer = cApLayers.GetApLayerByAliasName(sTblName)
            End If
            If oMyApLayer IsNot Nothing Then
                ' An ApLayer without a map layer is treated as a standalone table. Otherwise the
                ' layer must be a feature layer: casting any other layer kind throws, and the
                ' empty Catch then leaves the result Nothing.
                If oMyApLayer.pLayer Is Nothing Then
                    pTable = oMyApLayer.pTable
                Else
                    pTable = CType(CType(oMyApLayer.pLayer, IFeatureLayer).FeatureClass, ITable)
                End If
            End If
        Catch ex As Exception
        End Try
        Return pTable
    End Function

    ' create a rectangle polygon 
    '
    Public Shared Function MakePolygon(ByVal xMin As Double, ByVal yMin As Double, _
                                       ByVal xMax As Double, ByVal yMax As Double) As IGeometry

        ' Vertices run (xMin,yMin), (xMin,yMax), (xMax,yMax), (xMax,yMin) and back to the start.
        ' With y increasing upward this is a clockwise ring; for example, 0,0,10,5 gives a 10 by 5
        ' rectangle with five stored vertices.
        Dim pGeometry As IGeometry
        Dim pPolygon As IPolygon
        Dim pPtCol As IPointCollection
        Dim p1 As IPoint, p2 As IPoint, p3 As IPoint, p4 As IPoint

        pPolygon = New Polygon
        p1 = New Point
        p2 = New Point
        p3 = New Point
        p4 = New Point

        p1.PutCoords(xMin, yMin)
        p2.PutCoords(xMin, yMax)
        p3.PutCoords(xMax, yMax)
        p4.PutCoords(xMax, yMin)

        pPtCol = pPolygon
        pPtCol.AddPoint(p1)
        pPtCol.AddPoint(p2)
        pPtCol.AddPoint(p3)
        pPtCol.AddPoint(p4)
        ' Repeating the first point closes the ring explicitly, so the result does not depend on
        ' the geometry library closing it automatically.
        pPtCol.AddPoint(p1)   ' assumes last point defaults to first(some systems aren't)

        pGeometry = pPolygon

        Return pGeometry
    End Function

    ' create a rectangle polygon 
    ' the ordering of vertices is sensitive
    ' it should go in a clock-wise or counter-clock-wise direction
    Public Shared Function MakePolygon(ByVal p1 As IPoint, ByVal p2 As IPoint, _
                                       ByVal p3 As IPoint, ByVal p4 As IPoint) As IGeometry
        ' The four points are added exactly in the order given and the first is repeated to close
        ' the ring. Passing them out of order around the rectangle produces a self-crossing ring.
        Dim pPolygon As IPolygon
        Dim pGeometry As IGeometry
        Dim pPtCol As IPointCollection

        pPolygon = New Polygon
        pPtCol = pPolygon

        pPtCol.AddPoint(p1)
        pPtCol.AddPoint(p2)
        pPtCol.AddPoint(p3)
        pPtCol.AddPoint(p4)
        pPtCol.AddPoint(p1)   ' assumes last point defaults to first(some systems aren't)

        pGeometry = pPolygon

        Return pGeometry
    End Function


    '=========================================================================================================
    ' input:
    ' .      work space
    ' .      feature class or table name
    ' return object class opened
    '=========================================================================================================
    Public Shared Function OpenObjectClass(ByVal workspace As IWorkspace, ByVal featureClassName As String) As IObjectClass
        ' Searches in two passes: first the feature classes inside every feature dataset, then all
        ' datasets at the workspace root. A dataset matches when the last dot-separated part of
        ' its name equals the requested name case-insensitively, so "owner.Parcels" matches
        ' "parcels". Only datasets that implement IObjectClass are accepted.
        Dim strParts() As String
        Dim nLastPart As Integer
        Dim dset As IDataset
        Dim enumSet As IEnumDataset
        Dim datasetSub As IDataset
        Dim enumSub As IEnumDataset
        Dim featureWorkspace As IFeatureWorkspace
        Dim objectClass As IObjectClass
        OpenObjectClass = Nothing
        Try
            objectClass = Nothing
            featureWorkspace = workspace
            '========================================================
            '  look under a feature dataset
            enumSet = workspace.Datasets(esriDatasetType.esriDTFeatureDataset)
            dset = enumSet.Next

            While dset IsNot Nothing
                enumSub = dset.Subsets
                datasetSub = enumSub.Next
                While datasetSub IsNot Nothing
                    ' Splitting on "." strips database and owner qualifiers; a name without dots
                    ' yields a single part, so index nLastPart - 1 is always valid.
                    strParts = datasetSub.Name.Split(CChar("."))
                    nLastPart = strParts.Length
                    If StrComp(featureClassName, strParts(nLastPart - 1), CompareMethod.Text) = 0 Then
                        If TypeOf datasetSub Is IObjectClass Then
                            objectClass = CType(datasetSub, IObjectClass)
                            ' This exits only the inner subset loop. The outer loop continues over
                            ' the remaining feature datasets, so a match in a later dataset
                            ' replaces an earlier one.
                            Exit While
                        End If
                    End If
                    datasetSub = enumSub.Next
                End While
                dset = enumSet.Next
            End While

            ' The root-level pass runs only when no feature dataset held a match.
            If objectClass Is Nothing Then
                '========================================================
                '   look under root level
                '========================================================
                enumSet = workspace.Datasets(esriDatasetType.esriDTAny)
                dset = enumSet.Next
                While dset IsNot Nothing
                    strParts = dset.Name.Split(CChar("."))
                    nLastPart = strParts.Length
                    If StrComp(featureClassName, strParts(nLastPart - 1), CompareMethod.Text) = 0 Then
                        If TypeOf dset Is IObjectClass Then
                            objectClass = CType(dset, IObjectClass)
                            Exit While
                        End If
                    End If
                    dset = enumSet.Next
                End While
            End If
        Catch ex As Exception 'not found
            ' Errors are written to the log and reported to the caller as Nothing, the same result
            ' as "not found".
            ApConfig.write2Log(ex.ToString, True)
            Return Nothing
        End Try

        Return objectClass
    End Function

    ''' <summary>
    ''' calculate flow direction from pPoint to pPointNext
    ''' && return the angle from pPoint 2 pPointNext
    ''' </summary>
    ''' <param name="pPoint"></param>
    ''' <param name="pPointNext"></param>
    ''' <param name="alpha"></param>
    ''' <param name="cellSize"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFlowDir8(pPoint As IPoint, pPointNext As IPoint, ByRef alpha As Double, cellSize As Double) As Integer
        ' Here sin and cos hold the raw dy and dx between the points, not normalized values. Only
        ' their signs and closeness to zero are used before the angle is computed.
        Dim sin As Double = pPointNext.Y - pPoint.Y
        Dim cos As Double = pPointNext.X - pPoint.X

        ' Tolerance used to snap near-vertical or near-horizontal moves to an exact axis. It is
        ' one ten-thousandth of the cell size when that is positive, otherwise 1e-6.
        Dim EPS As Double = 0.000001

        Try
            If cellSize > 0 Then
                EPS = cellSize / 10000
            End If

            If cos = 0 AndAlso sin = 0 Then
                ' Coincident points have no direction; 255 is returned with alpha set to -π so
                ' callers can tell this case apart.
                GetFlowDir8 = 255
                alpha = -Math.PI
                Exit Function
            End If

            If Math.Abs(cos) <= EPS Then
                If sin > 0 Then
                    alpha = Math.PI / 2
                Else
                    alpha = Math.PI + Math.PI / 2
                End If
            ElseIf Math.Abs(sin) <= EPS Then
                If cos > 0 Then
                    alpha = 0
                Else
                    alpha = Math.PI
                End If
            Else
                ' Acos of dx over the distance gives an angle in [0, π] measured counterclockwise
                ' from east. It cannot tell up from down, which the next step corrects.
                alpha = Math.Acos(((pPointNext.X - pPoint.X)) _
                                  / (Math.Sqrt((pPointNext.X - pPoint.X) * (pPointNext.X - pPoint.X) _
                                               + (pPointNext.Y - pPoint.Y) * (pPointNext.Y - pPoint.Y))))

                ' When dy is negative the angle is mirrored to 2π - alpha, so alpha covers [0,
                ' 2π). Both branches apply the same mirror. For example, dx = -1, dy = -1 gives
                ' acos(-1/√2) = 3π/4, which becomes 5π/4.
                If sin < 0 Then
                    If cos < 0 Then
                        alpha = 2 * Math.PI - alpha
                    Else
                        alpha = 2 * Math.PI - alpha
                    End If
                End If
            End If

            ' The circle is split into eight π/4 sectors centered on the compass directions. They
            ' map to the D8 codes: east 1, north-east 128, north 64, north-west 32, west 16,
            ' south-west 8, south 4 and south-east 2. For example, dx = 1, dy = 1 gives π/4, hence
            ' 128, and 5π/4 gives 8.
            If (alpha >= 0 AndAlso alpha < Math.PI / 8.0) OrElse alpha > 15 * Math.PI / 8.0 Then
                GetFlowDir8 = 1
            ElseIf alpha >= Math.PI / 8.0 AndAlso alpha < 3 * Math.PI / 8.0 Then
                GetFlowDir8 = 128
            ElseIf alpha >= 3 * Math.PI / 8.0 AndAlso alpha < 5 * Math.PI / 8.0 Then
                GetFlowDir8 = 64
            ElseIf alpha >= 5 * Math.PI / 8.0 AndAlso alpha < 7 * Math.PI / 8.0 Then
                GetFlowDir8 = 32
            ElseIf alpha >= 7 * Math.PI / 8.0 AndAlso alpha < 9 * Math.PI / 8.0 Then
                GetFlowDir8 = 16
            ElseIf alpha >= 9 * Math.PI / 8.0 AndAlso alpha < 11 * Math.PI / 8.0 Then
                GetFlowDir8 = 8
            ElseIf alpha >= 11 * Math.PI / 8.0 AndAlso alpha < 13 * Math.PI / 8.0 Then
                GetFlowDir8 = 4
            ElseIf alpha >= 13 * Math.PI / 8.0 AndAlso alpha < 15 * Math.PI / 8.0 Then
                GetFlowDir8 = 2
            End If
        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' Rebuilds an ApLayer's table or layer reference directly from a data path instead of from a
    ''' map. It returns 1 for a Nothing ApLayer, 0 when it finishes (even if nothing could be
    ''' opened) and the error number on an exception, with sErrorMsg filled in.
    ''' </summary>
    Public Shared Function FindpLayer4ApLayerWithoutMap(pApLayer As ApLayer, ByRef sErrorMsg As String, Optional sDataPath As String = "") As Integer
        Dim pWksp As IWorkspace = Nothing
        Dim pBasicToc As ILayer = Nothing
        Dim pItemDataset As IDataset
        Dim pItemTable As ITable = Nothing
        Dim pRasterDs As IRasterDataset


        Try
            With pApProgMgr.pUtils

                If pApLayer Is Nothing Then
                    Return 1
                End If

                ' Only the reference matching the layer type is cleared. Reopening happens below
                ' only when both pTable and pLayer end up Nothing.
                If pApLayer.LayerType = ApLayer.ApLayerType.TabularData Then
                    pApLayer.pTable = Nothing
                Else
                    pApLayer.pLayer = Nothing
                End If
                '
                ' if we haven't identified an ITable or ILayer yet
                '
                If (pApLayer.pTable Is Nothing) And (pApLayer.pLayer Is Nothing) Then
                    pApLayer.pWorkSpace = Nothing
                    ' Without a data path no workspace is opened, so the layer ends with pLayer
                    ' set to Nothing.
                    If sDataPath <> "" Then
                        If (pApLayer.LayerType = ApLayer.ApLayerType.GridLayer) Or (pApLayer.LayerType = ApLayer.ApLayerType.ImageLayer) Then
                            pWksp = CType(.OpenRasterWorkspace(sDataPath), IWorkspace)
                        Else
                            pWksp = CType(.OpenFeatureWorkspace(sDataPath), IWorkspace)
                        End If
                    End If

                    If pWksp IsNot Nothing Then
                        If (pApLayer.LayerType = ApLayer.ApLayerType.GridLayer) Or (pApLayer.LayerType = ApLayer.ApLayerType.ImageLayer) Then
                            ' The raster dataset is opened from the layer name and the data path
                            ' rather than through pWksp; the new raster layer takes the dataset's
                            ' name.
                            pRasterDs = .OpenRasterDataset(pApLayer.Name, sDataPath, Nothing)
                            If pRasterDs IsNot Nothing Then
                                pItemDataset = CType(pRasterDs, IDataset)
                                Dim pRasterLayer As IRasterLayer
                                pRasterLayer = New RasterLayer
                                pRasterLayer.CreateFromDataset(pRasterDs)
                                pRasterLayer.Name = pItemDataset.Name
                                pBasicToc = CType(pRasterLayer, ILayer)
                            End If
                        ElseIf pApLayer.LayerType = ApLayer.ApLayerType.TabularData Then
                            pItemTable = .OpenTable(pWksp, pApLayer.Name, sDataPath)
                            ' Falls back to the alias name when no table matches the layer name.
                            If pItemTable Is Nothing Then pItemTable = .OpenTable(pWksp, pApLayer.AliasName, sDataPath)

                            If pItemTable IsNot Nothing Then
                                pItemDataset = CType(pItemTable, IDataset)
                            End If
                        Else
                            Dim pFeatureClass As IFeatureClass
                            pFeatureClass = .OpenFeatureClass(CType(pWksp, IFeatureWorkspace), pApLayer.Name)
                            If pFeatureClass IsNot Nothing Then
                                Dim pFL As IFeatureLayer
                                pFL = New FeatureLayer
                                pFL.FeatureClass = pFeatureClass
                                ' The new feature layer is named after the feature class alias,
                                ' not the ApLayer name.
                                pFL.Name = pFeatureClass.AliasName
                                pBasicToc = CType(pFL, ILayer)
                            End If
                        End If
                    End If

                    ' A found table takes priority; otherwise pLayer receives the raster or
                    ' feature layer, or Nothing when neither was opened.
                    If pItemTable IsNot Nothing Then
                        pApLayer.pTable = pItemTable
                    Else
                        pApLayer.pLayer = pBasicToc
                    End If

                End If

            End With
            Return 0
        Catch ex As Exception
            sErrorMsg = "FindpLayer4ApLayerWithoutMap: " & Err.Number & "," & Err.Description
            Return Err.Number
        End Try
    End Function

    ''' <summary>
    ''' Returns the index of the first vertex whose coordinates equal pPoint's, scanning from the
    ''' start or, when bSearchFromStart is False, from the end. It returns -1 when nothing matches
    ''' or the collection is empty, because the loop bounds then never overlap.
    ''' </summary>
    Public Shared Function GetPointIndex(pPointCol As IPointCollection, pPoint As IPoint, Optional bSearchFromStart As Boolean = True) As Integer

        Dim idxStar As Integer  ' loop start point
        Dim [step] As Integer ' loop step
        Dim idxEnd As Integer ' end point
        Dim i As Integer  ' loop control

        GetPointIndex = -1
        idxEnd = pPointCol.PointCount - 1
        Try
            If bSearchFromStart Then
                idxStar = 0
                idxEnd = idxEnd
                [step] = 1
            Else
                idxStar = idxEnd
                idxEnd = 0
                [step] = -1
            End If
            ' Coordinates are compared as formatted "X,Y" strings. This amounts to exact equality
            ' of the two doubles, with no tolerance, so nearly equal vertices do not match.
            Dim strXY As String = pPoint.X & "," & pPoint.Y
            Dim pPtX As IPoint
            Dim strXY2 As String

            For i = idxStar To idxEnd Step [step]
                pPtX = pPointCol.Point(i)
                strXY2 = pPtX.X & "," & pPtX.Y
                If strXY = strXY2 Then
                    GetPointIndex = i
                    Exit For
                End If
            Next

        Catch ex As Exception
        End Try
    End Function


    ''' <summary>
    ''' assumes pixel is square and gets length of x side ( which is equal to y side )
    ''' </summary>
    ''' <param name="pRasterLayer"></param>
    ''' <param name="pSpRef">pSpatial reference , optional </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCellSize(ByVal pRasterLayer As IRasterLayer, Optional ByRef pSpRef As ISpatialReference = Nothing, Optional ByRef pExt As IEnvelope = Nothing, Optional ByRef w As Double = 0, Optional ByRef h As Double = 0) As Double
        Try
            ' Delegates to the IRaster overload; if the layer has no usable raster, the exception
            ' is swallowed and 0 is returned.
            GetCellSize = GetCellSize(pRasterLayer.Raster, pSpRef, pExt, w, h)
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function GetCellSize(ByVal pRaster As IRaster, Optional ByRef pSpRef As ISpatialReference = Nothing, Optional ByRef pExt As IEnvelope = Nothing, Optional ByRef w As Double = 0, Optional ByRef h As Double = 0) As Double
        Try
            Dim pRasterProps As IRasterProps
            pRasterProps = pRaster
            ' Only the X component of the mean cell size is returned, on the assumption that cells
            ' are square. The ByRef outputs receive the spatial reference, the extent and the
            ' width and height in pixels.
            GetCellSize = pRasterProps.MeanCellSize.X
            pSpRef = pRasterProps.SpatialReference
            pExt = pRasterProps.Extent
            w = pRasterProps.Width
            h = pRasterProps.Height
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' it's for GPAddError
    ''' </summary>
    ''' <param name="message"></param>
    ''' <param name="sErrMsg"></param>
    ''' <param name="errNumber"></param>
    ''' <param name="pLogger"></param>
    ''' <remarks></remarks>
    Public Shared Sub ShowErrMsgGP(ByRef message As IGPMessages, sErrMsg As String, errNumber As Integer, Optional ByRef pLogger As ApLogger = Nothing)
        ' With geoprocessing messages the error is attached with its number. Otherwise it goes to
        ' the progress manager, and DoEvents lets the form repaint during long work.
        Try
            If message IsNot Nothing Then
                message.AddError(errNumber, sErrMsg)
            Else
                pApProgMgr.SetMsg(sErrMsg)
                System.Windows.Forms.Application.DoEvents()
            End If
        Catch ex As Exception

        Finally
            ' Placed in Finally so the error is logged even when adding it to the message object
            ' fails.
            Write2Log(sErrMsg, False, -1, True, "", pLogger)
        End Try
    End Sub

    ''' <summary>
    ''' for message warning gp
    ''' </summary>
    ''' <param name="message"></param>
    ''' <param name="sMsg"></param>
    ''' <param name="bWarning"></param>
    ''' <param name="pLogger"></param>
    ''' <remarks></remarks>
    Public Shared Sub ShowMsgGP(ByRef message As IGPMessages, sMsg As String,
                                Optional ByVal bWarning As Boolean = False,
                                Optional bWrite2Log As Boolean = True, Optional ByRef pLogger As ApLogger = Nothing,
                                Optional debugLevel As Integer = 3)
        ' Warnings are always added, but ordinary messages reach the geoprocessing object only
        ' when debugLevel is above 0. Without a message object, the trimmed text is shown
        ' regardless of both settings, and the log receives the untrimmed text.
        Try
            If message IsNot Nothing Then
                If bWarning Then
                    message.AddWarning(sMsg)
                Else
                    If debugLevel > 0 Then
                        message.AddMessage(sMsg)
                    End If
                End If

            Else
                pApProgMgr.SetMsg(Trim(sMsg))
                System.Windows.Forms.Application.DoEvents()
            End If
            If bWrite2Log Then
                Write2Log(sMsg, False, -1, True, "", pLogger)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function IsValidFileName(FileName As String) As Boolean
        ' Only characters invalid in file names are checked, so any path separator makes this
        ' False; a Nothing argument throws instead of returning.
        Return FileName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) < 0
    End Function

    Public Shared Function GetParentPath(path As String) As String
        Dim sParentPath As String
        sParentPath = ""
        Try
            ' GetParent returns Nothing for a root directory, so the result stays "". Null, empty
            ' or malformed paths are caught below, and other exception types are not caught.
            Dim di As DirectoryInfo = Directory.GetParent(path)
            If di IsNot Nothing Then sParentPath = di.FullName
        Catch ex As ArgumentNullException
            sParentPath = ""
        Catch ex As ArgumentException
            sParentPath = ""
        End Try
        Return sParentPath
    End Function

    '''' <summary>
    '''' check whether a directory has write access 
    '''' </summary>
    '''' <param name="sPath">folder path</param>
    '''' <returns>True/FALSE</returns>
    '''' <remarks></remarks>
    Public Shared Function HasWriteAccess(sPath As String) As Boolean
        ' Delegates entirely to the shared framework implementation.
        Return ESRI.PRIREFEN.ApFramework.ApConfigBasic.HasWriteAccess(sPath)
    End Function

#End Region

End Class
