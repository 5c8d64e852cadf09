' Supplies map-window helpers for ArcMap code: lookups that find a feature layer, raster layer,
' dataset or table by name, and drawing routines that paint or flash geometry on the screen
' display. The lookups walk the map's layers and tables, or a workspace's datasets, in index order
' and return the first match, or Nothing. Most compare names in upper case. The flash routines use
' inverting raster operations so each shape is drawn twice and the screen returns to its prior
' state. FlashFeature brackets them with StartDrawing and FinishDrawing, while the Draw routines
' bracket themselves. DrawExtent and CreatePolygonElement build a graphic element that stays in
' the map's graphics container rather than a one-off screen paint.
Imports System.Math
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display



Namespace ESRI.PRIREFEN.ApFramework
    Partial Public Class ApUtilsGen

        ''' <summary>
        ''' Paints the polygon once, straight to the screen, with inverting fill and outline
        ''' operations, so a second call with the same polygon restores the pixels under it. Nothing
        ''' is added to the graphics container, and the next refresh clears the paint.
        ''' </summary>
        Public Sub DrawPolygonXOR(ByRef pMap As IMap, ByRef m_pPolygon As IPolygon)
            ' A missing polygon is a silent no-op, so callers can toggle an outline that may not
            ' exist yet.
            If m_pPolygon Is Nothing Then
                Return
            End If
            Dim pFillSymbol As ISimpleFillSymbol = New SimpleFillSymbolClass
            Dim pSymbol As ESRI.ArcGIS.Display.ISymbol = pFillSymbol
            pSymbol.ROP2 = 7 'esriROPXOrPen
            Dim pColor As ESRI.ArcGIS.Display.IRgbColor = New RgbColorClass
            With pColor
                .UseWindowsDithering = False
                .Red = 45
                .Green = 45
                .Blue = 45
            End With
            pFillSymbol.Color = pColor
            Dim pOutline As ILineSymbol = pFillSymbol.Outline
            ' The outline gets its own raster operation, separate from the fill's, so its edge
            ' inverts differently from the interior.
            With CType(pOutline, ESRI.ArcGIS.Display.ISymbol)
                .ROP2 = esriRasterOpCode.esriROPNotXOrPen
            End With
            With pColor
                .Red = 145
                .Green = 145
                .Blue = 145
                pOutline.Color = pColor
                pOutline.Width = 0.1
            End With
            pFillSymbol.Outline = pOutline
            Dim pActiveView As IActiveView = pMap
            ' A cache id of -1 paints to the window rather than to a screen cache, so the shape
            ' shows at once without a refresh.
            pActiveView.ScreenDisplay.StartDrawing(0, -1)
            pActiveView.ScreenDisplay.SetSymbol(pSymbol)
            pActiveView.ScreenDisplay.DrawPolygon(m_pPolygon)
            pActiveView.ScreenDisplay.FinishDrawing()
        End Sub

        ''' <summary>
        ''' Returns the first feature layer whose name matches, or Nothing. A same-named layer of
        ''' another kind is skipped and the search goes on, so with a raster "ROADS" at index 0 and
        ''' a feature "ROADS" at index 2, index 2 is returned.
        ''' </summary>
        Public Function GetpFeatureLayer(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal LayerName As String, ByVal bCaseSensitive As Boolean) As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim pLayer As ESRI.ArcGIS.Carto.ILayer = Nothing
            Dim pFLayer As ESRI.ArcGIS.Carto.ILayer = Nothing
            Dim LayerNameInProj As String
            Dim nTocLayerLoop As Short
            Try
                ' With bCaseSensitive False, both sides are upper-cased, so "Roads" and "ROADS"
                ' compare equal.
                If bCaseSensitive = False Then LayerName = UCase(LayerName)
                ' pMap.Layer by index reaches only the map's top-level layers, so a layer inside a
                ' group layer is not found.
                For nTocLayerLoop = 0 To pMap.LayerCount - 1
                    pLayer = pMap.Layer(nTocLayerLoop)
                    LayerNameInProj = pLayer.Name
                    If bCaseSensitive = False Then LayerNameInProj = UCase(LayerNameInProj)
                    If LayerNameInProj = LayerName Then
                        If TypeOf pLayer Is ESRI.ArcGIS.Carto.IFeatureLayer Then
                            pFLayer = pLayer
                            Exit For
                        End If
                    End If
                Next
            Catch e As Exception
                ' Any failure while walking the layers is only logged, and the layer found so far
                ' (normally Nothing) is still returned.
                ApConfigBasic.write2Log("GetpFeatureLayer,-4095 " + e.ToString, False)
            Finally
                pLayer = Nothing
            End Try

            GetpFeatureLayer = pFLayer
        End Function

        ''' <summary>
        ''' Same search as GetpFeatureLayer, but it keeps only raster layers and has no error
        ''' handler, so an exception from the map reaches the caller.
        ''' </summary>
        Public Function GetpRasterLayer(ByVal pMap As ESRI.ArcGIS.Carto.IMap, ByVal LayerName As String, ByVal bCaseSensitive As Boolean) As ESRI.ArcGIS.Carto.IRasterLayer
            If bCaseSensitive = False Then LayerName = UCase(LayerName)
            Dim pLayer As ESRI.ArcGIS.Carto.ILayer = Nothing
            Dim pFLayer As ESRI.ArcGIS.Carto.ILayer = Nothing
            Dim LayerNameInProj As String
            Dim nTocLayerLoop As Short
            For nTocLayerLoop = 0 To pMap.LayerCount - 1
                pLayer = pMap.Layer(nTocLayerLoop)
                LayerNameInProj = pLayer.Name
                If bCaseSensitive = False Then LayerNameInProj = UCase(LayerNameInProj)
                If LayerNameInProj = LayerName Then
                    If TypeOf pLayer Is ESRI.ArcGIS.Carto.IRasterLayer Then
                        pFLayer = pLayer
                        Exit For
                    End If
                End If
            Next
            GetpRasterLayer = pFLayer
        End Function

        ''' <summary>
        ''' Scans the workspace's datasets, filtered by intDataType, and returns the first one whose
        ''' name matches exactly (ignoring case and outer spaces) or ends with the requested name.
        ''' </summary>
        Public Function GetpDataset(ByRef pWorkspace As IWorkspace, ByVal strDatasetName As String, Optional ByVal intDataType As esriDatasetType = esriDatasetType.esriDTAny) As IDataset
            Dim pDatasetTemp As IDataset
            Dim pDatasetOutput As IDataset = Nothing
            Dim pEnumDataset As IEnumDataset
            Dim strDebugTest As String
            pEnumDataset = pWorkspace.Datasets(intDataType)
            strDebugTest = UCase(strDatasetName)
            pDatasetTemp = pEnumDataset.Next
            Do While Not pDatasetTemp Is Nothing
                ' The suffix test compares the last Len(strDatasetName) characters. Asking for
                ' "ROADS" checks the last 5 characters of each name, so "GIS.ROADS" matches, and
                ' so does any other name ending in those letters, such as "MAINROADS".
                If UCase(Trim(pDatasetTemp.Name)) = strDebugTest Or UCase(strDatasetName) = UCase(Right(pDatasetTemp.Name, Len(strDatasetName))) Then
                    'HYDRO.NHD_FLOWLINE.SHP  contain NHD_FLOWLINE.SHP
                    pDatasetOutput = pDatasetTemp
                    Exit Do
                End If
                pDatasetTemp = pEnumDataset.Next
            Loop
            GetpDataset = pDatasetOutput
        End Function

        ''' <summary>
        ''' Opens a table by name directly in the given feature workspace. When OpenTable throws,
        ''' the failure is logged only if bit 1 of ProgDebugLevel is set. The function's default
        ''' Nothing result is returned in either case.
        ''' </summary>
        Public Function GetpTableInWorkspace(ByRef pWorkspace As IFeatureWorkspace, ByVal strTableName As String) As ITable
            Dim pFTable As ITable = Nothing
            Try
                pFTable = pWorkspace.OpenTable(strTableName)
                GetpTableInWorkspace = pFTable
            Catch e As Exception
                If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                    ApConfigBasic.write2Log(New StackFrame().GetMethod().Name + e.ToString, False)
                    GetpTableInWorkspace = Nothing
                End If
            End Try
        End Function

        ''' <summary>
        ''' Finds a table in two ways. For table or any-type requests, it searches the map's
        ''' standalone tables by name, optionally also requiring a workspace path. For other types,
        ''' it opens the table in the workspace of the first feature layer that lives in a feature
        ''' dataset. Returns Nothing when nothing matches or an error occurs.
        ''' </summary>
        Public Function GetpTable(ByRef pMap As IMap, ByVal strTableName As String, Optional ByVal iDataType As ESRI.ArcGIS.Geodatabase.esriDatasetType = ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTAny, Optional ByVal WorkspacePath As String = "") As ITable
            Dim pLayer As IFeatureLayer = Nothing
            Dim pFDataset As IFeatureDataset
            Dim pFWorkspace As IFeatureWorkspace = Nothing
            Dim pFTable As ITable = Nothing
            Try
                Dim i As Integer
                Dim pTmpTable As ITable
                Dim pTmpDataset As IDataset
                Dim pFDatasetName_Base As String
                Dim bWorkspacePathMatch As Boolean = False
                If Not (WorkspacePath = "") Then
                    WorkspacePath = UCase(WorkspacePath)
                End If
                ' Only an .SDE connection path is reduced to its file name, so "C:\CONN\PROD.SDE"
                ' becomes "PROD.SDE" before it is compared with each table's workspace path.
                If Right(WorkspacePath, 4) = ".SDE" Then
                    i = InStrRev(WorkspacePath, "\")
                    If i > 0 Then
                        WorkspacePath = Right(WorkspacePath, Len(WorkspacePath) - i)
                    End If
                End If
                'Get table via Map first
                If iDataType = esriDatasetType.esriDTTable Or iDataType = esriDatasetType.esriDTAny Then
                    Dim pTableCollection As ESRI.ArcGIS.Carto.ITableCollection = CType(pMap, ITableCollection)
                    If Not pTableCollection Is Nothing Then
                        For i = 0 To pTableCollection.TableCount - 1
                            pTmpTable = pTableCollection.Table(i)
                            pTmpDataset = pTmpTable
                            If Not pTmpDataset Is Nothing Then
                                ' A table matches on its full name or on the base name from
                                ' GetDatasetBaseName, so a qualified name can be found by its
                                ' short form.
                                pFDatasetName_Base = GetDatasetBaseName(pTmpDataset.Name, ".", "")
                                If UCase(pTmpDataset.Name) = UCase(strTableName) Or UCase(pFDatasetName_Base) = UCase(strTableName) Then
                                    If WorkspacePath = "" Then
                                        bWorkspacePathMatch = True
                                    Else
                                        s = UCase(GetWorkspacePath(pTmpDataset.Workspace, Nothing, ""))
                                        If s = UCase(WorkspacePath) Then
                                            bWorkspacePathMatch = True
                                        Else
                                            ' When the paths differ, the shorter one only has to
                                            ' appear inside the longer one. For example,
                                            ' "PROD.SDE" is accepted inside any workspace path
                                            ' that contains "PROD.SDE".
                                            Dim iPFormWorkspacePathLen As Integer = Len(WorkspacePath)
                                            If Len(s) > iPFormWorkspacePathLen Then
                                                If InStr(s, WorkspacePath) > 0 Then
                                                    bWorkspacePathMatch = True
                                                End If
                                            Else
                                                If InStr(WorkspacePath, s) > 0 Then
                                                    bWorkspacePathMatch = True
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' bWorkspacePathMatch is never reset inside the loop, but the
                                    ' loop exits as soon as it becomes True, so it applies only to
                                    ' the table just tested.
                                    If bWorkspacePathMatch Then
                                        pFTable = pTmpTable
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End If
                Else
                    Dim pMapLayer As ILayer
                    ' The loop stops at the first feature layer whose class sits in a feature
                    ' dataset. Layers whose class does not leave pFWorkspace empty.
                    For i = 0 To pMap.LayerCount - 1
                        pMapLayer = pMap.Layer(i)
                        If TypeOf pMapLayer Is IFeatureLayer Then
                            pLayer = pMapLayer
                            pFDataset = pLayer.FeatureClass.FeatureDataset
                            If Not pFDataset Is Nothing Then
                                pFWorkspace = pFDataset.Workspace
                                Exit For
                            End If
                        End If
                    Next
                    ' A message box and an early exit (returning Nothing) happen only when the map
                    ' has no feature layer at all. When feature layers exist but none is in a
                    ' feature dataset, the function falls through and returns Nothing without a
                    ' message.
                    If pLayer Is Nothing Then
                        MsgBox("No feature layer exist in " + pMap.Name + vbCrLf + "From: GetpTable")
                        Exit Function
                    End If
                    If Not pFWorkspace Is Nothing Then
                        pFTable = pFWorkspace.OpenTable(strTableName)
                    End If
                End If
            Catch e As Exception
                ApConfigBasic.write2Log("GetpTable,-4285 " + e.ToString, False)
                pFTable = Nothing
            End Try
            GetpTable = pFTable
        End Function

        ''' <summary>
        ''' Flashes a line by drawing it, waiting, and drawing it again with an inverting pen, so
        ''' each pass shows the line and then erases it. The caller must have called StartDrawing on
        ''' pDisplay, as FlashFeature does.
        ''' </summary>
        Public Sub FlashLine(ByRef pDisplay As IScreenDisplay, ByRef pGeometry As IGeometry, nTimes As Short, lInterval As Integer)
            Dim i As Short
            Dim pColor As ESRI.ArcGIS.Display.RgbColor
            Dim sym As ESRI.ArcGIS.Display.ISimpleLineSymbol
            sym = New ESRI.ArcGIS.Display.SimpleLineSymbol
            sym.Width = 4
            pColor = New ESRI.ArcGIS.Display.RgbColor
            pColor.Green = 128
            CType(sym, ESRI.ArcGIS.Display.ISymbol).ROP2 = esriRasterOpCode.esriROPNotXOrPen
            pDisplay.SetSymbol(CType(sym, ESRI.ArcGIS.Display.ISymbol))
            ' nTimes outside 1..20 falls back to 2, and lInterval outside 1..10000 milliseconds
            ' falls back to 300.
            If nTimes <= 0 Or nTimes > 20 Then nTimes = 2
            If lInterval <= 0 Or lInterval > 10000 Then lInterval = 300
            ' The loop runs from 0 to nTimes inclusive, so nTimes = 2 gives three on/off flashes,
            ' each lasting lInterval.
            For i = 0 To nTimes
                pDisplay.DrawPolyline(pGeometry)
                Sleep(lInterval)
                pDisplay.DrawPolyline(pGeometry)
            Next
        End Sub

        ''' <summary>
        ''' Polygon version of FlashLine with no outline, so only the inverted interior flashes. On
        ''' Error Resume Next means a drawing failure is skipped rather than raised.
        ''' </summary>
        Public Sub FlashPolygon(ByRef pDisplay As IScreenDisplay, ByRef pGeometry As IGeometry, nTimes As Short, lInterval As Integer)
            On Error Resume Next
            Dim i As Short
            Dim pColor As ESRI.ArcGIS.Display.RgbColor
            Dim sym As ESRI.ArcGIS.Display.ISimpleFillSymbol
            sym = New ESRI.ArcGIS.Display.SimpleFillSymbol
            sym.Outline = Nothing
            pColor = New ESRI.ArcGIS.Display.RgbColor
            pColor.Green = 128
            CType(sym, ESRI.ArcGIS.Display.ISymbol).ROP2 = esriRasterOpCode.esriROPNotXOrPen
            pDisplay.SetSymbol(CType(sym, ESRI.ArcGIS.Display.ISymbol))
            If nTimes <= 0 Or nTimes > 20 Then nTimes = 2
            If lInterval <= 0 Or lInterval > 10000 Then lInterval = 300
            For i = 0 To nTimes
                pDisplay.DrawPolygon(pGeometry)
                Sleep(lInterval)
                pDisplay.DrawPolygon(pGeometry)
            Next
        End Sub

        ''' <summary>
        ''' Point version of FlashLine, using a circle marker. It has the same clamping and the same
        ''' nTimes + 1 flash count.
        ''' </summary>
        Public Sub FlashPoint(ByRef pDisplay As IScreenDisplay, ByRef pGeometry As IGeometry, nTimes As Short, lInterval As Integer)
            Dim i As Short
            Dim pColor As ESRI.ArcGIS.Display.RgbColor
            Dim sym As ESRI.ArcGIS.Display.ISimpleMarkerSymbol
            sym = New ESRI.ArcGIS.Display.SimpleMarkerSymbol
            sym.Style = esriSimpleMarkerStyle.esriSMSCircle
            pColor = New ESRI.ArcGIS.Display.RgbColor
            pColor.Green = 128
            CType(sym, ESRI.ArcGIS.Display.ISymbol).ROP2 = esriRasterOpCode.esriROPNotXOrPen
            pDisplay.SetSymbol(CType(sym, ESRI.ArcGIS.Display.ISymbol))
            If nTimes <= 0 Or nTimes > 20 Then nTimes = 2
            If lInterval <= 0 Or lInterval > 10000 Then lInterval = 300
            For i = 0 To nTimes
                pDisplay.DrawPoint(pGeometry)
                Sleep(lInterval)
                pDisplay.DrawPoint(pGeometry)
            Next
        End Sub

        ''' <summary>
        ''' Opens drawing on the active view's screen display, sends the feature's shape to the
        ''' flash routine for its geometry type, and then closes drawing. Geometry types other than
        ''' polyline, polygon and point are ignored.
        ''' </summary>
        Public Sub FlashFeature(ByRef pFeature As IFeature, ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, nTimes As Short, lInterval As Integer)
            pMxDoc.ActiveView.ScreenDisplay.StartDrawing(0, -1)
            ' Only zero is changed here. Negative or oversized counts are clamped inside the flash
            ' routines.
            If nTimes = 0 Then nTimes = 2
            Dim pDisplay As IScreenDisplay
            Dim pGeometry As IGeometry
            With pFeature.Shape
                Select Case .GeometryType
                    Case esriGeometryType.esriGeometryPolyline
                        pDisplay = pMxDoc.ActiveView.ScreenDisplay
                        pGeometry = pFeature.Shape
                        FlashLine(pDisplay, pGeometry, nTimes, lInterval)
                    Case esriGeometryType.esriGeometryPolygon
                        pDisplay = pMxDoc.ActiveView.ScreenDisplay
                        pGeometry = pFeature.Shape
                        FlashPolygon(pDisplay, pGeometry, nTimes, lInterval)
                    Case esriGeometryType.esriGeometryPoint
                        pDisplay = pMxDoc.ActiveView.ScreenDisplay
                        pGeometry = pFeature.Shape
                        FlashPoint(pDisplay, pGeometry, nTimes, lInterval)
                End Select
            End With
            pMxDoc.ActiveView.ScreenDisplay.FinishDrawing()
        End Sub

        ''' <summary>
        ''' Reports whether the given form object is in the Forms collection, by reference identity.
        ''' Forms is late-bound, so it must expose Count and a zero-based indexer.
        ''' </summary>
        Public Function IsFormLoaded(ByVal TheFormToFind, Optional ByVal Forms = Nothing) As Boolean
            Dim i As Short
            Dim FormLoadedTest As Boolean = False
            For i = 0 To Forms.Count - 1
                If Forms(i) Is TheFormToFind Then
                    FormLoadedTest = True : Exit For
                End If
            Next
            IsFormLoaded = FormLoadedTest
        End Function

        Public Function GetWorkSpace(ByRef pMap As IMap) As IWorkspace
            GetWorkSpace = GetWorkSpaceViaMap(pMap, "", "")
        End Function

        ''' <summary>
        ''' Plain Euclidean distance in the points' coordinate units, so (0,0) and (3,4) give 5. If
        ''' either point is Nothing, -9999 is returned as a sentinel, never a real distance.
        ''' </summary>
        Public Function GetPointDistance(ByRef pPointA As IPoint, ByVal pPointB As IPoint) As Double
            'get distance for two points
            If Not pPointA Is Nothing And Not pPointB Is Nothing Then
                GetPointDistance = (((pPointA.X - pPointB.X) ^ 2 + (pPointA.Y - pPointB.Y) ^ 2) ^ 0.5)
            Else : GetPointDistance = -9999
            End If
        End Function

        ''' <summary>
        ''' Paints the point once with the caller's symbol, bracketed by its own StartDrawing and
        ''' FinishDrawing. Nothing persists, so the next refresh removes it.
        ''' </summary>
        Public Sub DrawPoint(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef pSymbol As ESRI.ArcGIS.Display.ISymbol, ByVal pPoint As IPoint)
            Dim pDisplay As IScreenDisplay = pMxDoc.ActiveView.ScreenDisplay
            pDisplay.StartDrawing(0, -1)
            pDisplay.SetSymbol(pSymbol) : pDisplay.DrawPoint(CType(pPoint, IGeometry))
            pDisplay.FinishDrawing()
        End Sub

        ''' <summary>
        ''' Polygon version of DrawPoint: a one-off screen paint with the given symbol.
        ''' </summary>
        Public Sub DrawPolygon(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef pSymbol As ESRI.ArcGIS.Display.ISymbol, ByVal pPolygon As IPolygon)
            Dim pDisplay As IScreenDisplay = pMxDoc.ActiveView.ScreenDisplay
            pDisplay.StartDrawing(0, -1)
            pDisplay.SetSymbol(pSymbol) : pDisplay.DrawPolygon(CType(pPolygon, IGeometry))
            pDisplay.FinishDrawing()
        End Sub

        ''' <summary>
        ''' Adds a red-outlined, unfilled rectangle for the envelope to the map's graphics container
        ''' under the name sName, so it persists and can later be removed by name. Errors jump to
        ''' the cleanup at L0, and the sub returns without raising.
        ''' </summary>
        Public Sub DrawExtent(ByRef pEnv As IEnvelope2, ByRef pMap As IMap, Optional ByVal bRefresh As Boolean = False, Optional ByVal sName As String = "ExtentRect", Optional ByVal bOnlyOne As Boolean = False)
            On Error GoTo L0
            Dim pRGBColor250 As ESRI.ArcGIS.Display.IColor
            Dim pPolygon As ESRI.ArcGIS.Geometry.IPolygon
            Dim pElement As ESRI.ArcGIS.Carto.IElement
            Dim pVM As ESRI.ArcGIS.Carto.IViewManager = pMap
            ' VerboseEvents is switched on for the map and left on after this sub returns.
            pVM.VerboseEvents = True
            Dim pActiveView As IActiveView = pMap
            Dim pScreenDisplay As IScreenDisplay = pActiveView.ScreenDisplay
            If sName = "" Then sName = "ExtentRect"
            If Not pEnv Is Nothing Then
                pPolygon = New ESRI.ArcGIS.Geometry.Polygon
                ' The ring is closed by adding LowerLeft again, so the polygon has five vertices
                ' for the four corners.
                With CType(pPolygon, IPointCollection)
                    .AddPoint(pEnv.LowerLeft)
                    .AddPoint(pEnv.LowerRight)
                    .AddPoint(pEnv.UpperRight)
                    .AddPoint(pEnv.UpperLeft)
                    .AddPoint(pEnv.LowerLeft)
                End With
                pRGBColor250 = GetRGBColor(250, 30, 30)
                ' The fill style is null, so pRGBColor250 is not painted, and only the 2-point red
                ' outline shows.
                pElement = CreatePolygonElement(pPolygon, esriSimpleLineStyle.esriSLSSolid, 2, GetRGBColor(255, 0, 0), esriSimpleFillStyle.esriSFSNull, pRGBColor250)
                pActiveView.GraphicsContainer.AddElement(pElement, 0)
                ' Old elements named sName are removed after the new element is added but before
                ' it is named, so the new rectangle survives and is the only one left with that
                ' name.
                If bOnlyOne Then RemoveElementsByName(pMap, sName)
                SetElementName(pElement, sName)
                ' Without a refresh, the element exists in the container but may not appear until
                ' the view next redraws.
                If bRefresh = True Then
                    pActiveView.Refresh()
                End If
            End If
L0:
            pActiveView = Nothing
            pElement = Nothing
            pPolygon = Nothing
            pRGBColor250 = Nothing

        End Sub


        ''' <summary>
        ''' Polyline version of DrawPoint: a one-off screen paint with the given symbol.
        ''' </summary>
        Public Sub DrawPolyline(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef pSymbol As ESRI.ArcGIS.Display.ISymbol, ByVal pPolyLine As IPolyline)
            Dim pDisplay As IScreenDisplay = pMxDoc.ActiveView.ScreenDisplay
            pDisplay.StartDrawing(0, -1)
            pDisplay.SetSymbol(pSymbol)
            pDisplay.DrawPolyline(CType(pPolyLine, IGeometry))
            pDisplay.FinishDrawing()
        End Sub

        ''' <summary>
        ''' Builds a polygon graphic element whose fill symbol carries a simple line symbol as its
        ''' outline. The element is not added to any container; DrawExtent does that. On error, the
        ''' code jumps to L0 and the default Nothing is returned.
        ''' </summary>
        Public Function CreatePolygonElement(ByVal pPolygon As IGeometry, ByVal lOutLineStyle As esriSimpleLineStyle, ByVal lOutLineWidth As Double, ByVal pColorOutLine As IRgbColor, ByVal lFillStyle As esriSimpleFillStyle, ByVal pColorFill As IRgbColor) As IPolygonElement
            Dim pPolygonEle As IPolygonElement
            Dim pSimpleLineSymbol As ISimpleLineSymbol
            Dim pSimpleFillSymbol As ISimpleFillSymbol
            On Error GoTo L0

            pSimpleLineSymbol = New SimpleLineSymbol
            pSimpleLineSymbol.Width = lOutLineWidth
            pSimpleLineSymbol.Style = lOutLineStyle
            pSimpleLineSymbol.Color = pColorOutLine
            pSimpleFillSymbol = New SimpleFillSymbol
            pSimpleFillSymbol.Style = lFillStyle
            pSimpleFillSymbol.Color = pColorFill
            pSimpleFillSymbol.Outline = pSimpleLineSymbol
            pPolygonEle = New ESRI.ArcGIS.Carto.PolygonElement
            ' The symbol goes on through IFillShapeElement and the shape through IElement, because
            ' the polygon element exposes them on separate interfaces.
            DirectCast(pPolygonEle, IFillShapeElement).Symbol = pSimpleFillSymbol
            Dim pEle As IElement = pPolygonEle
            pEle.Geometry = pPolygon
            CreatePolygonElement = pPolygonEle
L0:
            pSimpleLineSymbol = Nothing
            pSimpleFillSymbol = Nothing
        End Function

        ''' <summary>
        ''' Builds a simple marker symbol and sets only the properties the caller supplied, leaving
        ''' library defaults for the rest. The arguments are late-bound Objects, so a value of the
        ''' wrong type fails the conversion, and the whole call then returns Nothing instead of a
        ''' partly configured symbol.
        ''' </summary>
        Public Function CreateSimpleMarkerSymbol(Optional ByRef yourColor As Object = Nothing, Optional ByRef yourAngle As Object = Nothing, Optional ByRef yourSize As Object = Nothing, Optional ByRef yourStyle As Object = Nothing, Optional ByRef yourXoffset As Object = Nothing, Optional ByRef yourYOffset As Object = Nothing) As ESRI.ArcGIS.Display.ISimpleMarkerSymbol
            Try
                CreateSimpleMarkerSymbol = New SimpleMarkerSymbol
                If Not IsNothing(yourAngle) Then CreateSimpleMarkerSymbol.Angle = yourAngle
                If Not IsNothing(yourColor) Then CreateSimpleMarkerSymbol.Color = yourColor
                If Not IsNothing(yourSize) Then CreateSimpleMarkerSymbol.Size = yourSize
                If Not IsNothing(yourStyle) Then CreateSimpleMarkerSymbol.Style = yourStyle
                If Not IsNothing(yourXoffset) Then CreateSimpleMarkerSymbol.XOffset = yourXoffset
                If Not IsNothing(yourYOffset) Then CreateSimpleMarkerSymbol.YOffset = yourYOffset
            Catch e As Exception
                CreateSimpleMarkerSymbol = Nothing
            End Try
        End Function

    End Class
End Namespace
