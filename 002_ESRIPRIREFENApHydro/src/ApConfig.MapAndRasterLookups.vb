' Shared helpers for ArcGIS map, workspace and raster work in a hydrology tool. They find layers
' and classes by the last dot-separated part of their names, open layers straight from disk for
' framework layer records, and read raster cell size and extent. They also build rectangles and
' bounding envelopes, turn a step between two points into an eight-direction flow code, and send
' messages either to geoprocessing output or to the progress manager. Most methods catch their own
' exceptions and return Nothing, 0, -1 or an empty value instead of throwing, so callers must test
' results rather than rely on errors.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB

Partial Public Class ApConfig
    Inherits ApConfigWork

    ''' <summary>
    ''' Builds a closed rectangular ring by going from (xMin,yMin) up to (xMin,yMax), across to
    ''' (xMax,yMax), down to (xMax,yMin) and back to the start, so the corners are visited
    ''' clockwise. For example, 0,0,10,5 gives the corners (0,0),(0,5),(10,5),(10,0),(0,0). The
    ''' bounds are not checked, so swapped minimum and maximum values still produce a ring, only in
    ''' reverse order.
    ''' </summary>
    Public Shared Function MakePolygon(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double) As IGeometry
        Dim pPoly As IPointCollection
        pPoly = New PolygonClass
        Dim p1 As IPoint, p12 As IPoint, p2 As IPoint, p4 As IPoint
        p1 = New PointClass
        p12 = New PointClass
        p2 = New PointClass
        p4 = New PointClass
        p1.PutCoords(xMin, yMin)
        p12.PutCoords(xMin, yMax)
        p2.PutCoords(xMax, yMax)
        p4.PutCoords(xMax, yMin)
        pPoly.AddPoint(p1)
        pPoly.AddPoint(p12)
        pPoly.AddPoint(p2)
        pPoly.AddPoint(p4)
        ' Adding the first corner again closes the ring; without it the collection would hold an
        ' open sequence of four points.
        pPoly.AddPoint(p1)

        MakePolygon = CType(pPoly, IGeometry)
    End Function
    ''' <summary>
    ''' Builds a four-sided ring from the caller's points in the order given, closing it by adding
    ''' p1 a second time. The caller is responsible for the order, so points passed in criss-cross
    ''' order give a self-crossing outline.
    ''' </summary>
    Public Shared Function MakePolygon(ByVal p1 As IPoint, ByVal p2 As IPoint, ByVal p3 As IPoint, ByVal p4 As IPoint) As IGeometry
        Dim pPoly As IPointCollection
        pPoly = New PolygonClass
        pPoly.AddPoint(p1)
        pPoly.AddPoint(p2)
        pPoly.AddPoint(p3)
        pPoly.AddPoint(p4)
        pPoly.AddPoint(p1)

        MakePolygon = CType(pPoly, IGeometry)
    End Function

    ''' <summary>
    ''' Looks through top-level layers, and through the direct children of group layers, for a
    ''' feature layer whose feature class alias ends in the given name. Nested groups below the
    ''' first level are not searched. Returns Nothing when nothing matches, when the name matches
    ''' more than one layer, or when an error occurs.
    ''' </summary>
    Public Shared Function ReturnFeatureLayerByDatabaseName(ByVal map As IMap, ByVal sLayerDatabaseName As String) As IFeatureLayer
        Dim iNumbers As Int32, pInputFC As IFeatureClass, pLayer As ILayer, pCompLayer As ICompositeLayer
        Dim pTmpGrpLayer As IGroupLayer, pTmpFeatLayer As IFeatureLayer
        Dim i As Int32, j As Int32, sName() As String, lIndex As Int32

        ' Nothing stays the result unless a match is found; iNumbers counts the matches so that
        ' duplicates can be rejected later.
        ReturnFeatureLayerByDatabaseName = Nothing
        Try
            For i = 0 To map.LayerCount - 1

                pLayer = map.Layer(i)

                If TypeOf pLayer Is IGroupLayer Then
                    pTmpGrpLayer = CType(pLayer, IGroupLayer)
                    pCompLayer = CType(pTmpGrpLayer, ICompositeLayer)
                    For j = 0 To pCompLayer.Count - 1
                        If TypeOf pCompLayer.Layer(j) Is IFeatureLayer Then
                            pTmpFeatLayer = CType(pCompLayer.Layer(j), IFeatureLayer)
                            pInputFC = pTmpFeatLayer.FeatureClass
                            If (Not pInputFC Is Nothing) Then
                                ' Only the part after the last dot is compared, without regard to
                                ' case, so an alias such as "owner.db.Streams" matches "streams".
                                ' An alias with no dot is compared whole.
                                sName = pInputFC.AliasName.Split(CChar((".")))
                                lIndex = sName.GetLength(0) - 1
                                If StrComp(sName(lIndex), sLayerDatabaseName, CompareMethod.Text) = 0 Then
                                    ReturnFeatureLayerByDatabaseName = pTmpFeatLayer
                                    iNumbers = iNumbers + 1
                                    ' This Exit For leaves only the loop over group children; the
                                    ' check after the loop then stops the scan over map layers.
                                    If iNumbers > 1 Then Exit For
                                End If
                            End If
                        End If
                    Next j
                End If
                ' A second match inside a group stops the outer loop, so the group layer itself is
                ' then never tested as a feature layer.
                If iNumbers > 1 Then
                    Exit For
                End If
                If TypeOf pLayer Is IFeatureLayer Then
                    pTmpFeatLayer = CType(pLayer, IFeatureLayer)
                    pInputFC = pTmpFeatLayer.FeatureClass
                    If (Not pInputFC Is Nothing) Then
                        sName = pInputFC.AliasName.Split(CChar((".")))
                        lIndex = sName.GetLength(0) - 1
                        If StrComp(sName(lIndex), sLayerDatabaseName, CompareMethod.Text) = 0 Then
                            ReturnFeatureLayerByDatabaseName = pTmpFeatLayer
                            iNumbers = iNumbers + 1
                            ' Here Exit For leaves the loop over map layers directly, since this
                            ' check sits in that loop.
                            If iNumbers > 1 Then Exit For
                        End If
                    End If
                End If
            Next i

            ' When the name matches twice, the user is told and the method returns Nothing instead
            ' of the last layer it found.
            If iNumbers > 1 Then
                ApConfigBasic.ShowMsg("More than one layer with same feature class name found in the map. Please remove the layer(s) and try again!", MsgBoxStyle.Information, "ReturnFeatureLayerByDatabaseName", False, -1L)
                ReturnFeatureLayerByDatabaseName = Nothing
                Exit Function
            End If

        Catch ex As Exception
            ' The error is logged and Nothing is returned, so a caller cannot tell a failure from
            ' a missing layer.
            ApConfigBasic.write2Log(ex.ToString(), True)
            ReturnFeatureLayerByDatabaseName = Nothing
            Exit Function

        End Try

    End Function
    ''' <summary>
    ''' Return feature class object by name
    ''' </summary>
    ''' <param name="workspace"></param>
    ''' <param name="featureClassName"></param>
    ''' <returns></returns>
    Public Shared Function OpenObjectClass(ByVal workspace As IWorkspace, _
                                           ByVal featureClassName As String) As IObjectClass
        ' The search runs in two passes. First it checks every subset of every feature dataset,
        ' then, only when nothing was found, the standalone feature classes. Names are compared by
        ' their last dot-separated part, without regard to case.
        Dim pObjectClass As IObjectClass = Nothing
        Dim pNameParts() As String
        Dim pFeatureDataset As IDataset
        Dim pEnumDataset As IEnumDataset, pEnumDatasetSub As IEnumDataset
        Dim pDataset As IDataset
        Dim pFeatureWorkspace As IFeatureWorkspace

        Dim length As Int32
        Try
            pFeatureWorkspace = CType(workspace, IFeatureWorkspace)
            pEnumDataset = workspace.Datasets(esriDatasetType.esriDTFeatureDataset)
            pFeatureDataset = pEnumDataset.Next
            While (Not pFeatureDataset Is Nothing)
                pEnumDatasetSub = pFeatureDataset.Subsets
                pDataset = pEnumDatasetSub.Next
                While (Not pDataset Is Nothing)

                    pNameParts = pDataset.Name.Split(CChar(("."c)))
                    length = pNameParts.Length
                    If (StrComp(featureClassName, pNameParts(length - 1), _
                        CompareMethod.Text) = 0) Then
                        ' A dataset whose name matches but that is not an object class is passed
                        ' over, and the search goes on to the next subset.
                        If (TypeOf pDataset Is IObjectClass) Then
                            pObjectClass = CType(pDataset, IObjectClass)
                            ' Exit While leaves only the loop over subsets; the loop over feature
                            ' datasets carries on with the next dataset.
                            Exit While
                        End If
                    End If
                    pDataset = pEnumDatasetSub.Next
                End While
                pFeatureDataset = pEnumDataset.Next
            End While

            ' If feature class is not in a feature dataset.
            If pObjectClass Is Nothing Then
                ' Second pass for feature classes that sit directly in the workspace rather than
                ' inside a feature dataset.
                pEnumDataset = workspace.Datasets(esriDatasetType.esriDTFeatureClass)
                pDataset = pEnumDataset.Next
                Do Until pDataset Is Nothing
                    pNameParts = pDataset.Name.Split(CChar(("."c)))
                    length = pNameParts.Length
                    If (StrComp(featureClassName, pNameParts(length - 1), _
                        CompareMethod.Text) = 0) Then
                        If (TypeOf pDataset Is IObjectClass) Then
                            pObjectClass = CType(pDataset, IObjectClass)
                            Exit Do
                        End If
                    End If
                    pDataset = pEnumDataset.Next
                Loop
            End If
        Catch ex As Exception
            ApConfigBasic.write2Log(ex.ToString(), True)
            ' On any error the method logs it and returns Nothing, even if a class was already
            ' found before the failure.
            OpenObjectClass = Nothing
            Exit Function
        End Try
        OpenObjectClass = pObjectClass


    End Function
    ''' <summary>
    ''' Determine flow direction from the current point to its downstream
    ''' </summary>
    ''' <param name="pPoint"></param>
    ''' <param name="pPointNext"></param>
    ''' <param name="alpha"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFlowDir8(ByVal pPoint As IPoint, _
            ByVal pPointNext As IPoint, ByRef alpha As Double, ByVal cellSize As Double) As Integer
        ' Returns the eight-direction code for the step from pPoint to pPointNext and sets alpha,
        ' through the ByRef parameter, to the step's angle in radians. The angle runs
        ' counterclockwise from the positive X axis, in the range 0 to two pi. The codes are 1
        ' east, 128 northeast, 64 north, 32 northwest, 16 west, 8 southwest, 4 south and 2
        ' southeast. Each one covers a 45-degree sector centred on its direction.
        Dim deltaY As Double
        Dim deltaX As Double
        Dim pntDist As Double
        Dim flowDir As Integer

        deltaY = pPointNext.Y - pPoint.Y
        deltaX = pPointNext.X - pPoint.X

        ' Default point distance
        pntDist = 0.000001
        Try
            If (cellSize > 0) Then
                pntDist = cellSize / 10000
            End If
            ' Identical points have no direction. They return code 255 and set alpha to minus pi,
            ' a value that no real step can produce.
            If ((deltaX = 0) And (deltaY = 0)) Then
                ' Weird situation
                flowDir = 255
                alpha = -ApConst.PI
                Return flowDir
            End If
            ' A near-zero X step is treated as straight up when deltaY is positive and straight
            ' down otherwise, so the arccosine is never taken for these cases.
            If ((Math.Abs(deltaX)) <= pntDist) Then
                If (deltaY > 0) Then
                    ' Degree: 90
                    alpha = ApConst.PI_2
                Else
                    ' Degree: 270
                    alpha = ApConst.PI_2 * 3
                End If
            ElseIf ((Math.Abs(deltaY)) <= pntDist) Then
                If (deltaX > 0) Then
                    alpha = 0
                Else
                    alpha = ApConst.PI
                End If
            Else
                ' The arccosine of deltaX over the step length gives an angle between 0 and pi,
                ' and it cannot tell up from down. Steps with a negative deltaY are therefore
                ' mirrored to 2 pi minus that angle. For example, deltaX 1 and deltaY -1 give
                ' pi/4, which is mirrored to 7 pi/4.
                alpha = Math.Acos((pPointNext.X - pPoint.X) / (Math.Sqrt((pPointNext.X - pPoint.X) * (pPointNext.X - pPoint.X) + (pPointNext.Y - pPoint.Y) * (pPointNext.Y - pPoint.Y))))
                If (deltaY < 0) Then
                    alpha = 2 * ApConst.PI - alpha
                End If
            End If

            ' The sectors are bounded at odd multiples of pi/8. For example, deltaX 1 and deltaY 1
            ' give alpha pi/4, about 0.785. That lies between pi/8 and 3 pi/8, so the code is 128.
            ' Mirrored 7 pi/4 lies between 13 pi/8 and 15 pi/8, so its code is 2.
            If (alpha >= 0 And alpha < ApConst.PI / 8) Or alpha > ApConst.PI / 8 * 15 Then
                flowDir = 1
            ElseIf alpha >= ApConst.PI / 8 And alpha < ApConst.PI / 8 * 3 Then
                flowDir = 128
            ElseIf alpha >= ApConst.PI / 8 * 3 And alpha < ApConst.PI / 8 * 5 Then
                flowDir = 64
            ElseIf alpha >= ApConst.PI / 8 * 5 And alpha < ApConst.PI / 8 * 7 Then
                flowDir = 32
            ElseIf alpha >= ApConst.PI / 8 * 7 And alpha < ApConst.PI / 8 * 9 Then
                flowDir = 16
            ElseIf alpha >= ApConst.PI / 8 * 9 And alpha < ApConst.PI / 8 * 11 Then
                flowDir = 8
            ElseIf alpha >= ApConst.PI / 8 * 11 And alpha < ApConst.PI / 8 * 13 Then
                flowDir = 4
            ElseIf alpha >= ApConst.PI / 8 * 13 And alpha < ApConst.PI / 8 * 15 Then
                flowDir = 2
            End If

        Catch ex As Exception

        End Try
        ' When an exception is swallowed above, the code returned is whatever flowDir held at that
        ' point, which is 0 if no sector had been chosen yet.
        Return flowDir
    End Function
    ''' <summary>
    ''' Fills the live layer or table of a framework layer record by opening it from sDataPath,
    ''' without looking at any map. Returns 0 on success, 1 when the record is Nothing, and the
    ''' error number on an exception, with the text put in sErrorMsg.
    ''' </summary>
    Public Shared Function FindpLayer4ApLayerWithoutMap(ByVal pApLayer As ApFramework.ApLayer, _
                               ByRef sErrorMsg As String, Optional ByVal sDataPath As String = "") As Integer
        Dim pInFC As IFeatureClass, pInFeatureLayer As IFeatureLayer
        Dim pApProgressor As ApUtilsGen, pLyr As ILayer, pIniWorkspace As IWorkspace
        Dim pRasterDS As IRasterDataset
        Dim pDS As IDataset, pRasLayer As IRasterLayer, pTab As ITable

        pIniWorkspace = Nothing
        pLyr = Nothing
        pTab = Nothing

        Try
            pApProgressor = ApConfigWork.pApProgMgr.pUtils
            If pApLayer Is Nothing Then
                FindpLayer4ApLayerWithoutMap = 1
                Exit Function
            End If

            ' Only the member that belongs to the layer type is cleared, so the reload below
            ' happens only when the other member is also empty.
            If pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.ApTable Then
                pApLayer.pTable = Nothing
            Else
                pApLayer.pLayer = Nothing
            End If

            If pApLayer.pTable Is Nothing And pApLayer.pLayer Is Nothing Then

                ' The stored workspace is cleared and not set again here, so callers must not
                ' count on it after this call.
                pApLayer.pWorkSpace = Nothing

                'Get the layer from the disk
                If sDataPath <> "" Then
                    ' Raster and annotation layers are opened through a raster workspace; every
                    ' other type is opened through a feature workspace.
                    If pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.ApRasterLayer Or pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.ApAnnoLayer Then
                        pIniWorkspace = CType(pApProgressor.OpenRasterWorkspace(sDataPath), IWorkspace)
                    Else
                        pIniWorkspace = CType(pApProgressor.OpenFeatureWorkspace(sDataPath), IWorkspace)
                    End If
                End If
                ' With an empty sDataPath no workspace is opened. pLyr then stays Nothing and is
                ' written back below, so the record ends up with no layer and the method still
                ' returns 0.
                If pIniWorkspace IsNot Nothing Then
                    If pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.ApRasterLayer Or pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.ApAnnoLayer Then
                        pRasterDS = pApProgressor.OpenRasterDataset(pApLayer.Name, sDataPath, Nothing)
                        If pRasterDS IsNot Nothing Then
                            pDS = CType(pRasterDS, IDataset)
                            pRasLayer = New RasterLayer
                            pRasLayer.CreateFromDataset(pRasterDS)
                            pRasLayer.Name = pDS.Name
                            pLyr = pRasLayer
                        End If
                    ElseIf pApLayer.LayerType = ApFramework.ApLayer.ApLayerType.ApTable Then
                        pTab = pApProgressor.OpenTable(pIniWorkspace, pApLayer.Name, sDataPath)
                        If pTab Is Nothing Then
                            ' If the table cannot be found by its name, the record's alias name is
                            ' tried next.
                            pTab = pApProgressor.OpenTable(pIniWorkspace, pApLayer.AliasName, sDataPath)
                        End If
                        If pTab IsNot Nothing Then
                            pDS = CType(pTab, IDataset)
                        End If
                    Else

                        pInFC = pApProgressor.OpenFeatureClass(CType(pIniWorkspace, IFeatureWorkspace), pApLayer.Name)
                        If pInFC IsNot Nothing Then
                            pInFeatureLayer = New FeatureLayer
                            pInFeatureLayer.FeatureClass = pInFC
                            ' The new layer is named from the feature class alias rather than from
                            ' the name stored in the record.
                            pInFeatureLayer.Name = pInFC.AliasName
                            pLyr = pInFeatureLayer
                        End If
                    End If
                End If

                ' A table found on disk goes into pTable; in every other case pLayer is set, which
                ' may be Nothing when opening failed.
                If pTab IsNot Nothing Then
                    pApLayer.pTable = pTab
                Else
                    pApLayer.pLayer = pLyr
                End If

            End If
            FindpLayer4ApLayerWithoutMap = 0
        Catch ex As Exception
            sErrorMsg = "FindpLayer4ApLayerWithoutMap: " & Err.Number.ToString & "," & Err.Description
            FindpLayer4ApLayerWithoutMap = Err.Number
        End Try
    End Function
    ''' <summary>
    ''' Get index of a point from a point collection
    ''' </summary>
    ''' <param name="pPointCol"></param>
    ''' <param name="pPoint"></param>
    ''' <param name="bSearchFromStart"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetPointIndex(ByVal pPointCol As IPointCollection,
                                        ByVal pPoint As IPoint, _
                                            Optional ByVal bSearchFromStart As Boolean = True) As Int32
        ' Finds the position of a point in a collection by comparing "X,Y" strings built from the
        ' coordinates. Only points whose coordinates convert to the same text match, so points
        ' that differ in a far decimal place do not. Returns -1 when no point matches or when an
        ' error occurs.
        Dim i As Int32, sPointStr As String, sTestPointStr As String
        Dim pTestPoint As IPoint, iEndNumber As Integer, iIncrement As Integer, iStartNumber As Integer
        Dim iLastIndex As Integer
        Dim intPointIdx As Integer = -1

        ' PointCount is read outside the Try, so a Nothing collection throws to the caller. An
        ' empty collection gives -1 here, and the loop then runs zero times in either direction.
        iLastIndex = pPointCol.PointCount - 1
        Try
            'User define whether to search from start or not
            If bSearchFromStart Then
                iStartNumber = 0
                iEndNumber = iLastIndex
                iIncrement = 1
            Else
                ' Searching from the end returns the last matching index, which matters when the
                ' collection holds the same point more than once, as a closed ring does.
                iStartNumber = iLastIndex
                iEndNumber = 0
                iIncrement = -1
            End If

            sPointStr = pPoint.X & "," & pPoint.Y
            For i = iStartNumber To iEndNumber Step iIncrement
                pTestPoint = pPointCol.Point(i)
                sTestPointStr = pTestPoint.X & "," & pTestPoint.Y
                If sPointStr = sTestPointStr Then
                    intPointIdx = i
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
        Return intPointIdx
    End Function
    ''' <summary>
    ''' Obtain cell size, spatial reference, extent from a raster layer
    ''' </summary>
    ''' <param name="pRasterLayer">a raster layer</param>
    ''' <param name="pSpRef">spatial reference</param>
    ''' <param name="pExt">raster extent</param>
    ''' <param name="w">raster dimension</param>
    ''' <param name="h">raster dimension</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCellSize(ByVal pRasterLayer As IRasterLayer, _
             Optional ByRef pSpRef As ISpatialReference = Nothing, _
             Optional ByRef pExt As IEnvelope = Nothing, _
             Optional ByRef w As Double = 0, Optional ByRef h As Double = 0) As Double
        ' Passes the layer's raster to the raster overload. On an error the result stays at its
        ' default of 0 and the ByRef outputs keep what they held.
        Try
            GetCellSize = GetCellSize(pRasterLayer.Raster, pSpRef, pExt, w, h)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Obtain cell size, spatial reference, extent from a raster dataset
    ''' </summary>
    ''' <param name="pRaster">a raster</param>
    ''' <param name="pSpRef">spatial reference</param>
    ''' <param name="pExt">raster extent</param>
    ''' <param name="w">raster dimension</param>
    ''' <param name="h">raster dimension</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCellSize(ByVal pRaster As IRaster, _
             Optional ByRef pSpRef As ISpatialReference = Nothing, _
             Optional ByRef pExt As IEnvelope = Nothing, _
             Optional ByRef w As Double = 0, Optional ByRef h As Double = 0) As Double
        ' The result is only the X part of the mean cell size, so rasters with non-square cells
        ' report their width. w and h receive the column and row counts. An error after the first
        ' assignment leaves the later outputs as they were.
        Try
            Dim pRasterProps As IRasterProps
            pRasterProps = CType(pRaster, IRasterProps)
            GetCellSize = pRasterProps.MeanCellSize.X
            pSpRef = pRasterProps.SpatialReference
            pExt = pRasterProps.Extent
            w = pRasterProps.Width
            h = pRasterProps.Height
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' show error messages
    ''' </summary>
    ''' <param name="message">error message</param>
    ''' <param name="sErrMsg">error message</param>
    ''' <param name="errNumber">error number</param>
    ''' <param name="pLogger">log file</param>
    ''' <remarks></remarks>
    Public Shared Sub ShowErrMsgGP(ByRef message As IGPMessages, ByVal sErrMsg As String, _
            ByVal errNumber As Integer, Optional ByRef pLogger As ApLogger = Nothing)

        ' When geoprocessing messages are supplied, the error is added to them; otherwise it goes
        ' to the progress manager, and DoEvents lets the window repaint during a long loop.
        Try
            If message IsNot Nothing Then
                message.AddError(errNumber, sErrMsg)
            Else
                pApProgMgr.SetMsg(sErrMsg)
                System.Windows.Forms.Application.DoEvents()
            End If
        Catch ex As Exception

        Finally
            ' Logging sits in Finally, so the message is written to the log even if showing it
            ' failed.
            Write2Log(sErrMsg, False, -1L, True, "", pLogger)
        End Try
    End Sub
    ''' <summary>
    ''' Show messages
    ''' </summary>
    ''' <param name="message">error message</param>
    ''' <param name="sMsg">message</param>
    ''' <param name="bWarning">boolean indicating warning message</param>
    ''' <param name="pLogger">log file</param>
    ''' <param name="debugLevel">debug level: 0 as final, 1 as normal, 2 as rudimentary</param>
    ''' <remarks></remarks>
    Public Overloads Shared Sub ShowMsgGP(ByRef message As IGPMessages, _
             ByVal sMsg As String, Optional ByVal bWarning As Boolean = False, _
             Optional ByVal bWrite2Log As Boolean = True, _
             Optional ByRef pLogger As ApLogger = Nothing, _
             Optional ByVal debugLevel As Int32 = 3)
        ' Warnings are always added to the geoprocessing output. Ordinary messages are added only
        ' when debugLevel is above 0, and with the default of 3 they always are. Without
        ' geoprocessing messages the trimmed text goes to the progress manager whatever the level.
        Try

            If message IsNot Nothing Then
                If (bWarning = True) Then
                    message.AddWarning(sMsg)
                Else
                    If (debugLevel > 0) Then message.AddMessage(sMsg)
                End If
            Else
                pApProgMgr.SetMsg(Trim(sMsg))
                System.Windows.Forms.Application.DoEvents()
            End If
            If bWrite2Log Then
                Write2Log(sMsg, False, -1L, True, "", pLogger)
            End If
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Checks only for characters that are invalid in a file name, so a full path fails because of
    ''' its separators: "a\b.txt" returns False. A Nothing name throws, since IndexOfAny is called
    ''' on it.
    ''' </summary>
    Public Shared Function IsValidFileName(ByVal FileName As String) As Boolean
        Dim blnResult As Boolean = True
        Dim intPos As Integer
        Dim arrInvalidChars As Char()

        'Check if any invalid filename chars are in the filename'
        arrInvalidChars = IO.Path.GetInvalidFileNameChars
        intPos = FileName.IndexOfAny(arrInvalidChars)
        If intPos >= 0 Then
            blnResult = False
        End If

        Return blnResult
    End Function

    Public Shared Function GetParentPath(ByVal path As String) As String
        Dim strParentPath As String = ""
        Dim di As System.IO.DirectoryInfo

        Try
            ' GetParent returns Nothing for a root such as "C:\", so a root gives an empty string.
            ' Nothing, empty or badly formed paths also give an empty string through the two Catch
            ' blocks, while other exceptions reach the caller.
            di = System.IO.Directory.GetParent(path)
            If di IsNot Nothing Then strParentPath = di.FullName
        Catch e As ArgumentNullException
            strParentPath = ""
        Catch e As ArgumentException
            strParentPath = ""
        End Try

        Return strParentPath
    End Function
    Public Shared Function HasWriteAccess(ByVal sPath As String) As Boolean
        ' Passes the check on to the framework's shared implementation unchanged.
        Return ESRI.PRIREFEN.ApFramework.ApConfigBasic.HasWriteAccess(sPath)
    End Function
    ''' <summary>
    ''' 'determines rectangle of interest given a specific featureclass and an optional array of feature-IDs
    ''' </summary>
    ''' <param name="pFC"></param>
    ''' <param name="intIDs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetBoundingRect(ByVal pFC As IFeatureClass, ByVal intIDs() As Integer) As IEnvelope
        'http://gis.stackexchange.com/questions/69152/retrieving-the-current-extent-of-a-feature-layer-as-a-geojson-string-via-c-sharp
        'http://arcgis.geonet.esri.com/thread/66978
        'http://forums.arcgis.com/threads/92636-Calculating-Layer-Extent-(in-map-units)-using-ArcObjects

        Dim xMin As Double = Double.MaxValue, yMin As Double = Double.MaxValue
        ' The extremes start at the opposite ends of the Double range, so the check after the loop
        ' can tell whether any feature added coordinates.
        Dim xMax As Double = Double.MinValue, yMax As Double = Double.MinValue
        Dim x As Double, y As Double
        Dim cur As Integer, numFeatures As Integer
        Dim pFCur As IFeatureCursor
        Dim ipEnv As IEnvelope, ipEnvFinal As IEnvelope
        Dim pFx As IFeature, pGeo As IGeometry, pPnt As IPoint

        ipEnv = New EnvelopeClass()
        ipEnvFinal = New EnvelopeClass()
        pFCur = Nothing
        cur = 0

        Try
            ' A non-empty ID array limits the envelope to those features; Nothing or an empty
            ' array covers every feature in the class.
            If intIDs IsNot Nothing AndAlso intIDs.Length > 0 Then
                numFeatures = intIDs.Length
                pFCur = pFC.GetFeatures(intIDs, False)
            Else
                numFeatures = pFC.FeatureCount(Nothing)

                pFCur = pFC.Search(Nothing, False)
            End If

            'Get Feature from Cursor
            pFx = pFCur.NextFeature()
            While Not pFx Is Nothing

                Try
                    pGeo = pFx.Shape
                    ' Point features add their own coordinates; other shapes add the corners of
                    ' their envelope. For example, points (1,5) and (3,2) give the envelope 1 to 3
                    ' in X and 2 to 5 in Y.
                    If (TypeOf pGeo Is IPoint) Then
                        pPnt = CType(pFx.Shape, IPoint)
                        ' The first feature sets all four bounds directly, and later features only
                        ' widen them.
                        If (cur = 0) Then
                            xMin = pPnt.X
                            xMax = pPnt.X
                            yMin = pPnt.Y
                            yMax = pPnt.Y
                            cur = cur + 1
                        Else
                            x = pPnt.X
                            y = pPnt.Y
                            If (x < xMin) Then
                                xMin = x
                            End If
                            If (x > xMax) Then
                                xMax = x
                            End If
                            If (y < yMin) Then
                                yMin = y
                            End If
                            If (y > yMax) Then
                                yMax = y
                            End If
                            cur = cur + 1
                        End If
                    Else
                        If (cur = 0) Then
                            ipEnv = pGeo.Envelope
                            xMin = ipEnv.XMin
                            xMax = ipEnv.XMax
                            yMin = ipEnv.YMin
                            yMax = ipEnv.YMax
                            cur = cur + 1
                        Else
                            ipEnv = pGeo.Envelope
                            xMin = If(ipEnv.XMin < xMin, ipEnv.XMin, xMin)
                            xMax = If(ipEnv.XMax > xMax, ipEnv.XMax, xMax)
                            yMin = If(ipEnv.YMin < yMin, ipEnv.YMin, yMin)
                            yMax = If(ipEnv.YMax > yMax, ipEnv.YMax, yMax)
                            cur = cur + 1
                        End If
                    End If
                Catch ex As Exception

                End Try

                pFx = pFCur.NextFeature()
            End While

            ipEnv = New EnvelopeClass
            ' If no feature added coordinates, the new envelope is returned with its bounds never
            ' set.
            If (xMin < Double.MaxValue) Then
                ipEnv.XMin = xMin
                ipEnv.XMax = xMax
                ipEnv.YMin = yMin
                ipEnv.YMax = yMax
            End If

        Catch ex As Exception

        Finally
            If (Not pFCur Is Nothing) Then
                ' The cursor is released in Finally so that its COM object is freed whether or not
                ' the loop finished.
                ReleaseComObject(pFCur)
                pFCur = Nothing
            End If
        End Try

        GetBoundingRect = ipEnv
    End Function

End Class
