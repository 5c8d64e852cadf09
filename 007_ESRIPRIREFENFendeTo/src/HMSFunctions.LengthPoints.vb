' Builds Z-aware copies of 2D polylines by reading a DEM raster layer's value at each vertex, and
' turns such 3D lines into a distance/elevation profile with a matching collection of the original
' vertices. The 3D builders fill a Hashtable of new polylines under the same keys as the input.
' The profile builders walk that Hashtable and keep a running length so that each line's distances
' continue from the end of the previous line. The "Index" variants read keys 0 to Count-1 in
' order, while the others follow Hashtable enumeration order. Each of these methods logs its
' elapsed time from T1 in Finally; CopyFeatureClassWithData2 separately copies every row of a
' feature class into a new or existing target class.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor

Imports ESRI.PRIREFEN.ApFramework
Imports System.ComponentModel

Partial Public Class HMSFunctions
    Inherits ApFunctions

    ''' <summary>
    ''' Fills cLZPoints with one (distance along the lines, Z) point per usable vertex and cXYPoints
    ''' with a copy of that vertex, so the k-th point of each collection describes the same vertex.
    ''' The lines are read by integer keys 0 to Count-1, so the profile follows key order; a missing
    ''' key makes the cast yield Nothing and the next member access throws. Returns the number of
    ''' vertices read, including skipped ones.
    ''' </summary>
    Shared Function GetLengthPointsIndex(ByVal htLines3D As Hashtable, ByRef cLZPoints As ESRI.ArcGIS.Geometry.IPointCollection, ByRef cXYPoints As ESRI.ArcGIS.Geometry.IPointCollection) As Integer

        Dim T1 As Long = DateTime.Now.Ticks
        Dim nPoints As Integer = 0, i As Integer, idLine As Integer, nLen As Double, cLinePoints As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pLine As ESRI.ArcGIS.Geometry.IPolyline, pPoint As ESRI.ArcGIS.Geometry.IPoint, nDistFromBegin As Double, nDistFromCurve As Double, bRightSide As Boolean, pxyPoint As ESRI.ArcGIS.Geometry.IPoint, pClone As ESRI.ArcGIS.esriSystem.IClone, nPointsTotal As Integer
        Dim nLinePoints As Integer

        Try
            ' A caller can pass existing collections to append to them; only Nothing is replaced
            ' with a new empty Polyline.
            If cLZPoints Is Nothing Then
                cLZPoints = New ESRI.ArcGIS.Geometry.Polyline
            End If
            If cXYPoints Is Nothing Then
                cXYPoints = New ESRI.ArcGIS.Geometry.Polyline
            End If
            nLen = 0
            nPointsTotal = htLines3D.Count
            For idLine = 0 To nPointsTotal - 1
                pLine = CType(htLines3D(idLine), ESRI.ArcGIS.Geometry.IPolyline)
                cLinePoints = CType(pLine, ESRI.ArcGIS.Geometry.IPointCollection)
                nLinePoints = cLinePoints.PointCount
                ' The count covers every vertex of the line, so it can exceed the number of points
                ' actually added to the two collections.
                nPoints += nLinePoints

                For i = 0 To nLinePoints - 1
                    pPoint = cLinePoints.Point(i)
                    ' Empty vertices and those failing the Z check add nothing to either
                    ' collection, which keeps the two collections the same length.
                    If Not (pPoint.IsEmpty) AndAlso IsNumeric(pPoint.Z) Then
                        pxyPoint = New ESRI.ArcGIS.Geometry.Point
                        ' With asRatio False, nDistFromBegin receives the distance along pLine
                        ' from its start to the point nearest pPoint, which for a vertex of the
                        ' line is the vertex's own station.
                        pLine.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, pPoint, False, pxyPoint, nDistFromBegin, _
                                                 nDistFromCurve, bRightSide)
                        ' The offset nLen chains the lines into one profile: if the first line is
                        ' 100 long and a vertex lies 30 along the second line, its X is 130.
                        pxyPoint.X = nLen + nDistFromBegin
                        pxyPoint.Y = pPoint.Z

                        cLZPoints.AddPoint(pxyPoint)
                        ' A clone is stored rather than pPoint, so later changes to the source
                        ' line's vertex do not reach cXYPoints.
                        pClone = CType(pPoint, ESRI.ArcGIS.esriSystem.IClone)
                        cXYPoints.AddPoint(CType(pClone.Clone, ESRI.ArcGIS.Geometry.IPoint))
                    End If
                Next
                ' The full line length is added even when some of its vertices were skipped, so
                ' stations on later lines stay true to their real position.
                nLen += pLine.Length

            Next
            Return nPoints
        Catch ex As Exception
            Write2Log("GetLengthPoints: " & ex.ToString)
            ' On failure the negated vertex count read so far is returned; a failure before any
            ' vertex was counted returns 0, the same as an empty input.
            Return -nPoints
        Finally
            Write2Log("GetLengthPoints: nPoints=" & nPoints, True, T1)
        End Try
    End Function

    ''' <summary>
    ''' Builds a Z-aware copy of each 2D polyline, keyed 0 to Count-1, taking each vertex's Z from
    ''' the DEM layer's identify result times zScale. Returns True on success and False after
    ''' logging any exception; lines already added to htPolyline3D stay there after a failure.
    ''' </summary>
    Shared Function Get3DPolylinesIndex(ByVal htPolyline2D As Hashtable, ByRef htPolyline3D As Hashtable, ByVal pProgmgr As ApProgworkMgr, _
                                       ByVal pDEMLayer As ESRI.ArcGIS.Carto.IRasterLayer, Optional zScale As Double = -1) As Boolean
        Dim k As Integer


        Dim T1 As Long = DateTime.Now.Ticks
        Dim nPoints As Integer = 0, i As Integer, idLine As Integer, cInLinePoints As ESRI.ArcGIS.Geometry.IPointCollection, cOutLinePoints As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pInLine As ESRI.ArcGIS.Geometry.IPolyline, pInPoint As ESRI.ArcGIS.Geometry.IPoint, pOutPoint As ESRI.ArcGIS.Geometry.IPoint, pOutLine As ESRI.ArcGIS.Geometry.IPolyline
        Dim nPointsTotal As Integer, uIdent As ESRI.ArcGIS.Carto.IIdentify, pDEMRaster As ESRI.ArcGIS.Geodatabase.IRaster, pIdentifyObjs As ESRI.ArcGIS.esriSystem.IArray
        Dim bValid As Boolean, sValue As String, pIdentifyObj As ESRI.ArcGIS.Carto.IRasterIdentifyObj, pZAware As ESRI.ArcGIS.Geometry.IZAware
        Try
            uIdent = CType(pDEMLayer, ESRI.ArcGIS.Carto.IIdentify)
            If htPolyline3D Is Nothing Then
                htPolyline3D = New Hashtable
            End If
            pDEMRaster = pDEMLayer.Raster

            ' Any negative zScale, including the default -1, asks GetDatasetZFactor for the
            ' raster's factor and falls back to 1 when that fails; zero or a positive value is
            ' used as given.
            If zScale < 0 Then
                bValid = GetDatasetZFactor(pDEMRaster, zScale)
                If bValid = False Then zScale = 1
            End If
            nPoints = 0
            nPointsTotal = htPolyline2D.Count
            ' Keys are read as integers 0 to Count-1, so the input must be keyed exactly that way;
            ' a gap gives Nothing and the next member access throws.
            For idLine = 0 To nPointsTotal - 1
                pInLine = CType(htPolyline2D(idLine), ESRI.ArcGIS.Geometry.IPolyline)
                pOutLine = New ESRI.ArcGIS.Geometry.Polyline
                cOutLinePoints = CType(pOutLine, ESRI.ArcGIS.Geometry.IPointCollection)
                pZAware = cOutLinePoints
                ' The output line must be Z-aware before points are added, or their Z values would
                ' not be kept in the geometry.
                pZAware.ZAware = True
                cInLinePoints = CType(pInLine, ESRI.ArcGIS.Geometry.IPointCollection)
                i = cInLinePoints.PointCount
                nPoints += i
                s = ""

                For k = 0 To i - 1
                    pInPoint = cInLinePoints.Point(k)
                    ' Empty vertices are dropped, so the output line can have fewer vertices than
                    ' the input while nPoints still counts all of them.
                    If Not (pInPoint.IsEmpty) Then
                        pOutPoint = New ESRI.ArcGIS.Geometry.Point
                        pZAware = pOutPoint
                        pZAware.ZAware = True
                        pOutPoint.X = pInPoint.X
                        pOutPoint.Y = pInPoint.Y


                        ' Identify works on the original 2D point, so the raster is sampled at the
                        ' vertex's X/Y location.
                        pIdentifyObjs = uIdent.Identify(pInPoint)
                        If Not (pIdentifyObjs Is Nothing) Then
                            ' Only the first identified object is used, and its MapTip text holds
                            ' the cell value.
                            pIdentifyObj = pIdentifyObjs.Element(0)

                            If Not pIdentifyObj Is Nothing Then
                                sValue = pIdentifyObj.MapTip
                                ' A non-numeric MapTip, such as a NoData cell, leaves the vertex's
                                ' Z unset but still adds the vertex; with "12.5" and zScale 0.3048
                                ' the Z becomes 3.81.
                                If IsNumeric(sValue) Then
                                    pOutPoint.Z = CDbl(sValue) * zScale
                                End If
                            End If
                        End If
                        cOutLinePoints.AddPoint(pOutPoint)

                    End If
                Next
                ' Hashtable.Add throws on a key already present, so passing a htPolyline3D that
                ' already holds one of these keys ends in the catch and returns False.
                htPolyline3D.Add(idLine, pOutLine)
            Next
            Return True
        Catch ex As Exception
            Write2Log("Get3DPolyLines: " & ex.ToString)
            Return False
        Finally
            Write2Log("Get3DPolyLines: nPoints=" & nPoints, True, T1)
        End Try
    End Function
    ''' <summary>
    ''' Same conversion as Get3DPolylinesIndex, but enumerates the Hashtable's entries, so any key
    ''' type works and each output line is stored under its input line's key. Enumeration order is
    ''' not the insertion order, so lines are processed in no fixed sequence.
    ''' </summary>
    Shared Function Get3DPolylines(ByVal htPolyline2D As Hashtable, ByRef htPolyline3D As Hashtable, ByVal pProgmgr As ApProgworkMgr, _
                                       ByVal pDEMLayer As ESRI.ArcGIS.Carto.IRasterLayer, Optional zScale As Double = -1) As Boolean


        Dim T1 As Long = DateTime.Now.Ticks
        Dim nPoints As Integer = 0, i As Integer, k As Integer, cInLinePoints As ESRI.ArcGIS.Geometry.IPointCollection, cOutLinePoints As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pInLine As ESRI.ArcGIS.Geometry.IPolyline, pInPoint As ESRI.ArcGIS.Geometry.IPoint, pOutPoint As ESRI.ArcGIS.Geometry.IPoint, pOutLine As ESRI.ArcGIS.Geometry.IPolyline
        Dim uIdent As ESRI.ArcGIS.Carto.IIdentify, pDEMRaster As ESRI.ArcGIS.Geodatabase.IRaster, pIdentifyObjs As ESRI.ArcGIS.esriSystem.IArray
        Dim bValid As Boolean, sValue As String, pIdentifyObj As ESRI.ArcGIS.Carto.IRasterIdentifyObj, pZAware As ESRI.ArcGIS.Geometry.IZAware

        Dim idLine As Object, pEntry As DictionaryEntry
        Try
            uIdent = CType(pDEMLayer, ESRI.ArcGIS.Carto.IIdentify)
            If htPolyline3D Is Nothing Then
                htPolyline3D = New Hashtable
            End If
            pDEMRaster = pDEMLayer.Raster

            If zScale < 0 Then
                bValid = GetDatasetZFactor(pDEMRaster, zScale)
                If bValid = False Then zScale = 1
            End If
            nPoints = 0
            ' Each entry's key is reused for the output, so the two Hashtables stay matched key by
            ' key whatever the order.
            For Each pEntry In htPolyline2D
                idLine = pEntry.Key
                pInLine = CType(pEntry.Value, ESRI.ArcGIS.Geometry.IPolyline)
                pOutLine = New ESRI.ArcGIS.Geometry.Polyline
                cOutLinePoints = CType(pOutLine, ESRI.ArcGIS.Geometry.IPointCollection)
                pZAware = cOutLinePoints
                pZAware.ZAware = True
                cInLinePoints = CType(pInLine, ESRI.ArcGIS.Geometry.IPointCollection)
                i = cInLinePoints.PointCount
                nPoints += i
                s = ""

                For k = 0 To i - 1
                    pInPoint = cInLinePoints.Point(k)
                    If Not (pInPoint.IsEmpty) Then
                        pOutPoint = New ESRI.ArcGIS.Geometry.Point
                        pZAware = pOutPoint
                        pZAware.ZAware = True
                        pOutPoint.X = pInPoint.X
                        pOutPoint.Y = pInPoint.Y


                        pIdentifyObjs = uIdent.Identify(pInPoint)
                        If Not (pIdentifyObjs Is Nothing) Then
                            pIdentifyObj = pIdentifyObjs.Element(0)

                            If Not pIdentifyObj Is Nothing Then
                                sValue = pIdentifyObj.MapTip
                                If IsNumeric(sValue) Then
                                    pOutPoint.Z = CDbl(sValue) * zScale
                                End If
                            End If
                        End If
                        cOutLinePoints.AddPoint(pOutPoint)

                    End If
                Next
                htPolyline3D.Add(pEntry.Key, pOutLine)
            Next
            Return True
        Catch ex As Exception
            Write2Log("Get3DPolyLines: " & ex.ToString)
            Return False
        Finally
            Write2Log("Get3DPolyLines: nPoints=" & nPoints, True, T1)
        End Try
    End Function
    ''' <summary>
    ''' Same profile as GetLengthPointsIndex, but the lines are taken in Hashtable enumeration order
    ''' rather than by key. Because each line's distances start at the total length of the lines
    ''' enumerated before it, the X values depend on that order and not on the keys.
    ''' </summary>
    Shared Function GetLengthPoints(ByVal htLines3D As Hashtable, ByRef cLZPoints As ESRI.ArcGIS.Geometry.IPointCollection, ByRef cXYPoints As ESRI.ArcGIS.Geometry.IPointCollection) As Integer

        Dim T1 As Long = DateTime.Now.Ticks
        Dim nPoints As Integer = 0, i As Integer, nLen As Double, cLinePoints As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pLine As ESRI.ArcGIS.Geometry.IPolyline, pPoint As ESRI.ArcGIS.Geometry.IPoint, nDistFromBegin As Double, nDistFromCurve As Double, bRightSide As Boolean, pxyPoint As ESRI.ArcGIS.Geometry.IPoint, pClone As ESRI.ArcGIS.esriSystem.IClone
        Dim nLinePoints As Integer
        Dim entry As DictionaryEntry
        Try
            If cLZPoints Is Nothing Then
                cLZPoints = New ESRI.ArcGIS.Geometry.Polyline
            End If
            If cXYPoints Is Nothing Then
                cXYPoints = New ESRI.ArcGIS.Geometry.Polyline
            End If
            nLen = 0
            ' The running total nLen grows in enumeration order, so two lines can swap positions
            ' in the profile when the Hashtable's internal order differs.
            For Each entry In htLines3D
                pLine = CType(entry.Value, ESRI.ArcGIS.Geometry.IPolyline)
                cLinePoints = CType(pLine, ESRI.ArcGIS.Geometry.IPointCollection)
                nLinePoints = cLinePoints.PointCount
                nPoints += nLinePoints

                For i = 0 To nLinePoints - 1
                    pPoint = cLinePoints.Point(i)
                    If Not (pPoint.IsEmpty) AndAlso IsNumeric(pPoint.Z) Then
                        pxyPoint = New ESRI.ArcGIS.Geometry.Point
                        pLine.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, pPoint, False, pxyPoint, nDistFromBegin, _
                                                 nDistFromCurve, bRightSide)
                        pxyPoint.X = nLen + nDistFromBegin
                        pxyPoint.Y = pPoint.Z

                        cLZPoints.AddPoint(pxyPoint)
                        pClone = CType(pPoint, ESRI.ArcGIS.esriSystem.IClone)
                        cXYPoints.AddPoint(CType(pClone.Clone, ESRI.ArcGIS.Geometry.IPoint))
                    End If
                Next
                nLen += pLine.Length

            Next
            Return nPoints
        Catch ex As Exception
            Write2Log("GetLengthPoints: " & ex.ToString)
            Return -nPoints
        Finally
            Write2Log("GetLengthPoints: nPoints=" & nPoints, True, T1)
        End Try
    End Function

    ''' <summary>
    ''' Copies every row of pSourceFeatureClass into a target class in a feature dataset or
    ''' workspace, creating the dataset and class when missing. Returns the number of features
    ''' stored, also when an error stops the copy part way. UseExistingLayer chooses what happens
    ''' when the target class already exists: 0 asks the user whether to delete it, 1 appends to it,
    ''' 2 empties it first.
    ''' </summary>
    Function CopyFeatureClassWithData2(ByVal pApp As ESRI.ArcGIS.Framework.IApplication, _
                           ByVal pSourceFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                           ByVal TargetDataSetName As String, _
                           Optional ByVal TargetFeatureClassName As String = "", _
                           Optional ByVal pTargetWorkSpace As IWorkspace = Nothing, _
                           Optional ByVal UseExistingLayer As Integer = 0, _
                           Optional ByVal pExcludedFields As ApFields = Nothing, _
                           Optional ByVal bProject As Boolean = False) As Long

        Dim pUtils As ApUtilsGen = ApConfigWork.pApProgMgr.pUtils
        ' A failing statement jumps to errhand with lResult 0, so its error is shown. The explicit
        ' GoTo statements set lResult to 1 first, and no message is shown for them.
        On Error GoTo errhand
        Dim lResult As Long, bValid As Boolean
        Dim lReturn As Long
        Dim iCount As Integer
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim fields As ESRI.ArcGIS.Geodatabase.IFields
        Dim field As ESRI.ArcGIS.Geodatabase.IField
        Dim uid As New ESRI.ArcGIS.esriSystem.UID
        Dim pGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pClonedGeometry As ESRI.ArcGIS.Geometry.IGeometry
        Dim pToSR As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pStatusbar As ESRI.ArcGIS.esriSystem.IStatusBar, pStepPro As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim iLayer As Integer
        Dim pFeatDataset As ESRI.ArcGIS.Geodatabase.IFeatureDataset
        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pNewFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pNewFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim P2 As ESRI.ArcGIS.Geodatabase.IDataset
        Dim nFeatureCount As Long, lResultCode As Long
        Dim pNewFields As ESRI.ArcGIS.Geodatabase.IFields
        Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
        Dim bEditing As Boolean = False
        Dim pEditor As IEditor = Nothing
        Dim hWnd As Long
        Dim pMouseCursor As IMouseCursor
        Dim aField() As Prirefen.ApFramework.TrnField
        Dim lField As TrnField
        Dim iField As Integer
        Dim pGeoColl As INetworkCollection

        lResult = 0

        ' Without an application no edit-state check is made; when the check fails the function
        ' ends with 0 and shows no error message.
        If Not pApp Is Nothing Then
            bValid = pUtils.ChkEditState(pApp)
            If Not bValid Then
                lResult = 1
                GoTo errhand
            End If
        End If

        ' Defaults: the target class takes the source's alias name, and the target workspace is
        ' the source's own workspace.
        If TargetFeatureClassName = "" Then
            TargetFeatureClassName = pSourceFeatureClass.AliasName
        End If


        If pTargetWorkSpace Is Nothing Then
            P2 = pSourceFeatureClass
            pTargetWorkSpace = P2.Workspace
        End If

        'Check if target dataset exists
        If TargetDataSetName = "" Then

            pFeatDataset = Nothing
        Else
            ' With a dataset name, that feature dataset is looked up in the target workspace and,
            ' if absent, created with the source's spatial reference; with no name the class goes
            ' straight into the workspace.
            pFeatDataset = pUtils.GetDatasetByName(0, "", "", TargetDataSetName, esriDatasetType.esriDTFeatureDataset, pTargetWorkSpace)

            'Create target dataset
            If pFeatDataset Is Nothing Then
                pGeoDataset = CType(pSourceFeatureClass, ESRI.ArcGIS.Geodatabase.IGeoDataset)
                pToSR = pGeoDataset.SpatialReference
                pFeatDataset = pUtils.CreateDataset(TargetDataSetName, pTargetWorkSpace, pToSR)
            End If

        End If

        'Check if the target dataset includes geometric networks
        Dim bGeomeNetworksExists As Boolean = False
        ' A dataset holding a geometric network forces the copy into an edit session below, just
        ' as a remote database workspace does.
        If Not pFeatDataset Is Nothing Then
            'Make it versioned if it isn't
            pUtils.Try2RegisterAsVersioned(CType(pFeatDataset, ESRI.ArcGIS.Geodatabase.IDataset), True)

            'Check if it has geometric network
            pGeoColl = CType(pFeatDataset, ESRI.ArcGIS.Geodatabase.INetworkCollection)
            If Not pGeoColl Is Nothing Then
                If pGeoColl.GeometricNetworkCount > 0 Then
                    bGeomeNetworksExists = True
                End If
            End If
        End If

        'Start edit operation if not already in edit mode
        If Not pApp Is Nothing Then
            ' An editor session is only used when an application is given and the workspace is
            ' remote or has a geometric network; otherwise rows are written without one.
            If pTargetWorkSpace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Or bGeomeNetworksExists Then
                uid.Value = "esriEditor.Editor"
                pEditor = pApp.FindExtensionByCLSID(uid)

                If pEditor.EditState = esriEditState.esriStateNotEditing Then
                    P2 = CType(pFeatDataset, ESRI.ArcGIS.Geodatabase.IDataset)
                    If Not P2 Is Nothing Then pUtils.Try2RegisterAsVersioned(P2, True)
                    pEditor.StartEditing(pTargetWorkSpace)
                    pEditor.StartOperation()
                    ' bEditing False marks a session this function started, so only that session
                    ' is stopped and saved at the end; a session that was already running is left
                    ' open.
                    bEditing = False
                Else
                    bEditing = True
                End If
            End If
        End If

        'check if table out exists and ask to overwrite.
        If pApp Is Nothing Then
            hWnd = 0
        Else
            hWnd = pApp.hWnd
        End If
        ' The existing-class lookup gets the application window handle, or 0 without an
        ' application.
        P2 = pUtils.GetDatasetByName(hWnd, "", TargetDataSetName, TargetFeatureClassName, esriDatasetType.esriDTFeatureClass, pTargetWorkSpace)

        If Not P2 Is Nothing Then
            ' Mode 0 deletes the existing class only after a Yes answer, leaving pFC unset so a
            ' new class is created below; No or Cancel end the function with no error message.
            ' Other values than 0, 1 and 2 also leave pFC unset.
            If UseExistingLayer = 0 Then
                iLayer = MsgBox(TargetFeatureClassName & " already exists." & vbCrLf & "Would you like to remove the layer? ", _
                                MsgBoxStyle.YesNoCancel)
                If iLayer = vbNo Or iLayer = vbCancel Then
                    If iLayer = vbNo Then
                        MsgBox("Can't overwrite the layer. Operation Cancelled.")
                    End If
                    lResult = 1
                    GoTo errhand
                Else
                    'delete the old target layer
                    If P2.CanDelete Then
                        P2.Delete()
                    Else
                        MsgBox("Cannot delete the dataset: " & TargetFeatureClassName)
                        lResult = 1
                        GoTo errhand
                    End If

                End If
            ElseIf UseExistingLayer = 1 Then
                pFC = CType(P2, ESRI.ArcGIS.Geodatabase.IFeatureClass)
            ElseIf UseExistingLayer = 2 Then
                pTable = CType(P2, ESRI.ArcGIS.Geodatabase.ITable)
                ' Deleting with a Nothing filter removes all rows, so mode 2 replaces the old
                ' contents instead of appending to them.
                pTable.DeleteSearchedRows(Nothing)
                pFC = CType(P2, ESRI.ArcGIS.Geodatabase.IFeatureClass)
            End If
        End If

        ' set up the progress bar
        If Not pApp Is Nothing Then
            pStatusbar = pApp.StatusBar
            pStepPro = pStatusbar.ProgressBar

            pStepPro.Show()
        End If

        pTable = pSourceFeatureClass
        ' RowCount with a Nothing filter counts every row and sets the progress range: with 250
        ' rows the bar advances one step per stored feature up to 250.
        nFeatureCount = pTable.RowCount(Nothing)


        If Not pApp Is Nothing Then
            If nFeatureCount > 0 Then
                pStepPro.MaxRange = nFeatureCount
                pStepPro.MinRange = 0
                pStepPro.Message = "Copy features."
                pStepPro.StepValue = 1
                pStepPro.Position = 0
            Else
                ' An empty source is only reported; the copy loop then runs zero times and the
                ' function returns 0.
                MsgBox(pSourceFeatureClass.AliasName & " has no records to copy.")
                pStepPro.Hide()
            End If
            pStepPro.Message = "Copy " & pSourceFeatureClass.AliasName
        End If

        'Create Target Feature Class if it doesn't exist
        If pFC Is Nothing Then
            If Not pFeatDataset Is Nothing Then
                ' Only the dataset path passes pExcludedFields; a class created directly in the
                ' workspace keeps all of the source's fields.
                pFC = pUtils.CopyFeatureClass2Dataset(pFeatDataset, pSourceFeatureClass, TargetFeatureClassName, pExcludedFields)
            Else
                pFC = pUtils.CopyFeatureClass2Workspace(pTargetWorkSpace, pSourceFeatureClass, TargetFeatureClassName)
            End If
        End If

        ' ready for copy 
        pFeatureCursor = pSourceFeatureClass.Search(Nothing, False)
        ' The target cursor is opened only to read the target's field list for the name lookup
        ' below.
        pNewFeatureCursor = pFC.Search(Nothing, False)
        fields = pFeatureCursor.Fields
        pNewFields = pNewFeatureCursor.Fields


        pMouseCursor = New ESRI.ArcGIS.Framework.MouseCursor
        pMouseCursor.SetCursor(2)

        iField = 0

        ' The field map is built once before the loop: geometry, object ID and the SHAPE_LENGTH
        ' and SHAPE_AREA fields (any case) are left out, since the target fills those itself.
        For iCount = 0 To fields.FieldCount - 1
            field = fields.Field(iCount)
            If field.Type <> esriFieldType.esriFieldTypeGeometry And field.Type <> esriFieldType.esriFieldTypeOID Then
                If UCase(field.Name) <> "SHAPE_LENGTH" And UCase(field.Name) <> "SHAPE_AREA" Then
                    lField = New TrnField
                    With lField
                        .FromField = field.Name
                        .lFromField = iCount
                        .ToField = field.Name
                        ' FindField gives -1 when the target has no field of that name, and such
                        ' entries are skipped during the copy.
                        .lToField = pNewFields.FindField(field.Name)
                    End With

                    ' ReDim Preserve grows the array by one entry per kept field, keeping the
                    ' entries already mapped.
                    ReDim Preserve aField(iField)
                    aField(iField) = lField
                    iField = iField + 1
                End If
            End If

        Next

        pFeature = pFeatureCursor.NextFeature
        pGeoDataset = CType(pFC, ESRI.ArcGIS.Geodatabase.IGeoDataset)
        pToSR = pGeoDataset.SpatialReference

        If Not pApp Is Nothing Then
            pStepPro.Message = CStr(fields.FieldCount) & " fields copied."
        End If

        lResultCode = 0
        pMouseCursor.SetCursor(2)

        ' Each source feature gets a new target feature; lResultCode counts features and is the
        ' value returned.
        Do While Not pFeature Is Nothing

            lResultCode = lResultCode + 1
            pNewFeature = pFC.CreateFeature


            For iCount = 0 To iField - 1
                lField = aField(iCount)
                If lField.lToField >= 0 Then
                    field = fields.Field(lField.lFromField)
                    If field.Type = esriFieldType.esriFieldTypeString Then
                        ' Concatenating with an empty string turns a null string value into an
                        ' empty string before it is written.
                        pNewFeature.Value(lField.lToField) = "" & pFeature.Value(lField.lFromField)
                    Else
                        pNewFeature.Value(lField.lToField) = pFeature.Value(lField.lFromField)
                    End If
                End If
            Next

            ' With bProject the geometry is copied and projected into the target's spatial
            ' reference; otherwise the shape is assigned unchanged, which assumes both classes
            ' share a spatial reference.
            If bProject Then
                pClonedGeometry = pFeature.ShapeCopy
                pClonedGeometry.Project(pToSR)
                pNewFeature.Shape = pClonedGeometry
            Else
                pNewFeature.Shape = pFeature.Shape
            End If

            ' Store writes the new feature; without it the field values and shape set above are
            ' not saved.
            pNewFeature.Store()

            If Not pApp Is Nothing Then
                pStepPro.Step()
                pStepPro.Message = "Copy " & lResultCode & " features"
            End If

            pFeature = pFeatureCursor.NextFeature

        Loop

        lReturn = lResultCode
        If Not pEditor Is Nothing Then
            ' The session is stopped with edits saved only if this function started it and it is
            ' still editing.
            If bEditing = False Then
                If pEditor.EditState = esriEditState.esriStateEditing Then
                    pEditor.StopOperation("Copy completed. ")
                    pEditor.StopEditing(True)
                End If
            End If
        End If
        GoTo EndSub
errhand:
        ' lResult is 0 only for runtime errors; the explicit GoTo paths set it to 1 to skip this
        ' message.
        If lResult = 0 Then
            MsgBox("From CopyFeatureClassWithData2  : Err.num=" & Err.Number & ", " & Err.Description)
        End If

        ' On error the count of features processed so far is still returned, and a session this
        ' function started is stopped with its edits saved.
        lReturn = lResultCode
        If Not pEditor Is Nothing Then
            If bEditing = False Then
                If pEditor.EditState = esriEditState.esriStateEditing Then
                    pEditor.StopOperation("Copy stopped due to error. " & Err.Number & ", " & Err.Description)
                    pEditor.StopEditing(True)
                End If
            End If
        End If

EndSub:
        ' Both the normal and the error path end here, so the progress bar and mouse cursor are
        ' always restored.
        If Not pStepPro Is Nothing Then
            pStepPro.Hide()
        End If
        If Not pMouseCursor Is Nothing Then
            pMouseCursor.SetCursor(0)
        End If
        If Not pNewFeatureCursor Is Nothing Then
            ' The cursors are released explicitly so their COM references are freed now rather
            ' than at garbage collection.
            Marshal.ReleaseComObject(pNewFeatureCursor)
            pNewFeatureCursor = Nothing
        End If
        If Not pFeatureCursor Is Nothing Then
            Marshal.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If
        CopyFeatureClassWithData2 = lReturn

    End Function
End Class
