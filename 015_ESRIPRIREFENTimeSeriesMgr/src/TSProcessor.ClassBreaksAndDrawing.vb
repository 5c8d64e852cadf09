' Builds class-breaks renderers that show time-series values on a feature layer, and reads those
' values from a time-series table, filtered by variable ID together with either a feature ID or a
' time step. It also writes one feature's values into a row of a target table, and draws a message
' in the upper-right corner of the map. SetLayerClassBreaksRenderer picks the layer and a ramp
' from CreateColorRamp, then hands the work to SetClassBreaksRendererWithMissingValue. InitEvents
' must run before any text drawing, because it turns on verbose map events and creates the
' m_pTextSymbol that DrawText and GetLeadingPoint use. DrawText relies on GetLeadingPoint, which
' relies on GetSizeOfOnePixel, and all three read the map through the shared pProgworkMgr and
' pActiveView; TerminateEvents undoes InitEvents.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Display
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN.ApUniqueIDMgr

Namespace ESRI.PRIREFEN.TimeSeriesMgr
Partial Public Class TSProcessor

    ''' <summary>
    ''' Holds the map whose events are followed; InitEvents sets it and TerminateEvents clears it
    ''' after switching verbose events off.
    ''' </summary>
    Private WithEvents ActiveViewEvents As Map

    ''' <summary>
    ''' Fills pRenderer with nBreaksCount + 1 classes: class 0 holds the missing value, and classes
    ''' 1..n split [nMinValue, nMaxValue] into equal intervals. For example, with min 0, max 10, 5
    ''' breaks and missing 0, the missing value becomes -10, Break(0) is -0.1, the breaks go 2, 4,
    ''' 6, 8, and the last one is 10.2. Any runtime error jumps to the handler and returns False,
    ''' which can leave the renderer partly set.
    ''' </summary>
    Public Function SetClassBreaksRendererWithMissingValue(ByVal pRenderer As IFeatureRenderer, ByVal sFieldName As String, ByVal nBreaksCount As Short, ByVal nMaxValue As Double, ByVal nMinValue As Double, Optional ByVal pColorRamp As IAlgorithmicColorRamp = Nothing, Optional ByVal sSeperator As String = "-", Optional ByVal sFormat As String = "0.0000", Optional ByVal nMissingValue As Double = 0.0#, Optional ByVal pMissingSymbol As ISymbol = Nothing, Optional ByVal iShapeType As esriShapeType = esriShapeType.esriShapePolygon, Optional ByVal iSize As Short = 8, Optional ByVal upRatio As Double = 0.1) As Boolean

        On Error GoTo ErrorHandle
        Dim i As Short
        Dim bResults As Boolean
        Dim nextBreak As Double
        Dim sLabel As String
        Dim pSimpleMarkerSymbol As ISimpleMarkerSymbol
        Dim pSimpleFillSymbol As ISimpleFillSymbol
        bResults = True

        ' A zero or negative count falls back to two data classes.
        If nBreaksCount < 1 Then
            nBreaksCount = 2
        End If

        ' With Nothing for both colors, CreateColorRamp builds a blue-to-red ramp with one color
        ' per data class.
        If pColorRamp Is Nothing Then
            pColorRamp = CreateColorRamp(nBreaksCount, Nothing, Nothing, "", esriColorRampAlgorithm.esriCIELabAlgorithm)
        End If

        ' Zero means the value was not given, so 0 cannot serve as an explicit missing code. The
        ' code then puts the missing value one full data range below the minimum, so it can never
        ' overlap real data. For example, min 5 and max 15 give -5.
        If nMissingValue = 0 Then
            nMissingValue = nMinValue - (nMaxValue - nMinValue)
        End If

        ' The default missing-value symbol is red. Point shapes get a marker of iSize, polylines
        ' get a plain line, and all other shapes get a hollow fill with a red outline.
        If pMissingSymbol Is Nothing Then
            If iShapeType = esriShapeType.esriShapePoint Or iShapeType = esriShapeType.esriShapePointM Or iShapeType = esriShapeType.esriShapePointZ Or iShapeType = esriShapeType.esriShapePointZM Then
                pMissingSymbol = New SimpleMarkerSymbolClass
                CType(pMissingSymbol, ISimpleMarkerSymbol).Color = pApUtils.GetRGBColor(255, 0, 0)
                CType(pMissingSymbol, ISimpleMarkerSymbol).Size = iSize
            Else
                Dim pSymbol As ISimpleLineSymbol
                pSymbol = New SimpleLineSymbolClass
                pSymbol.Color = pApUtils.GetRGBColor(255, 0, 0)
                Dim p As New SimpleFillSymbolClass
                p.Style = esriSimpleFillStyle.esriSFSHollow
                p.Outline = pSymbol
                pMissingSymbol = p
                ' Line features cannot draw a fill symbol, so for polylines the hollow fill is
                ' replaced by its red outline.
                If iShapeType = esriShapeType.esriShapePolyline Or iShapeType = esriShapeType.esriShapeGeneralPolyline Then pMissingSymbol = pSymbol
            End If

        End If

        With pRenderer
            ' MinimumBreak is the lower edge of class 0, so class 0 runs from the missing value up
            ' to Break(0).
            CType(pRenderer, IClassBreaksRenderer).MinimumBreak = nMissingValue
            CType(pRenderer, IClassBreaksRenderer).Field = sFieldName
            ' The extra class is the missing-value class at index 0.
            CType(pRenderer, IClassBreaksRenderer).BreakCount = nBreaksCount + 1
            For i = 0 To nBreaksCount
                If i = 0 Then
                    ' Missing value case
                    CType(pRenderer, IClassBreaksRenderer).Symbol(i) = pMissingSymbol

                    ' Break(0) sits 1% of the gap below nMinValue. The missing value therefore
                    ' lands in class 0, while the data minimum lands in class 1. For example, min
                    ' 0 and missing -10 give -0.1.
                    CType(pRenderer, IClassBreaksRenderer).Break(i) = nMinValue - (nMinValue - nMissingValue) / 100
                    CType(pRenderer, IClassBreaksRenderer).Label(i) = "Missing Value"
                Else
                    If iShapeType = esriShapeType.esriShapePoint Or iShapeType = esriShapeType.esriShapePointM Or iShapeType = esriShapeType.esriShapePointZ Or iShapeType = esriShapeType.esriShapePointZM Then
                        pSimpleMarkerSymbol = New SimpleMarkerSymbolClass
                        ' The ramp has only nBreaksCount colors and class 0 uses none of them, so
                        ' class i takes color i-1.
                        pSimpleMarkerSymbol.Color = pColorRamp.Color(i - 1)
                        pSimpleMarkerSymbol.Size = iSize
                        CType(pRenderer, IClassBreaksRenderer).Symbol(i) = CType(pSimpleMarkerSymbol, ISymbol)
                    ElseIf iShapeType = esriShapeType.esriShapePolyline Or iShapeType = esriShapeType.esriShapeGeneralPolyline Then
                        Dim pSimpleLineSymbol As ISimpleLineSymbol = New SimpleLineSymbolClass
                        pSimpleLineSymbol.Color = pColorRamp.Color(i - 1)
                        CType(pRenderer, IClassBreaksRenderer).Symbol(i) = CType(pSimpleLineSymbol, ISymbol)
                    Else
                        pSimpleFillSymbol = New SimpleFillSymbolClass
                        pSimpleFillSymbol.Color = pColorRamp.Color(i - 1)
                        CType(pRenderer, IClassBreaksRenderer).Symbol(i) = CType(pSimpleFillSymbol, ISymbol)
                    End If

                    ' Equal-width upper edge of class i. For example, min 0, max 10 and 5 classes
                    ' give 2, 4, 6, 8, 10.
                    nextBreak = nMinValue + i * (nMaxValue - nMinValue) / nBreaksCount
                    ' The top break is raised by upRatio of one interval, so values equal to
                    ' nMaxValue stay inside the last class. With the numbers above, 10 becomes 10
                    ' + 2 × 0.1 = 10.2.
                    If i = nBreaksCount Then nextBreak = nextBreak + (nMaxValue - nMinValue) / nBreaksCount * upRatio
                    CType(pRenderer, IClassBreaksRenderer).Break(i) = nextBreak

                    ' The first data label starts at nMinValue rather than Break(0), so the legend
                    ' hides the small gap left for the missing class.
                    If i = 1 Then
                        CType(pRenderer, IClassBreaksRenderer).Label(i) = Format(nMinValue, sFormat) & sSeperator & Format(CType(pRenderer, IClassBreaksRenderer).Break(i), sFormat)
                    Else
                        CType(pRenderer, IClassBreaksRenderer).Label(i) = Format(CType(pRenderer, IClassBreaksRenderer).Break(i - 1), sFormat) & sSeperator & Format(CType(pRenderer, IClassBreaksRenderer).Break(i), sFormat)
                    End If
                End If
            Next
        End With

        Return bResults
ErrorHandle:
        Return False
    End Function

    ''' <summary>
    ''' Returns an algorithmic ramp of nSize colors, and returns it whatever CreateRamp reports in
    ''' bOk. When pFromColor is Nothing, both ends are reset to blue and red, even if pToColor was
    ''' given. A size of 0 becomes 25, and the name is set only when it is not empty.
    ''' </summary>
    Public Function CreateColorRamp(ByVal nSize As Short, Optional ByVal pFromColor As IRgbColor = Nothing, Optional ByVal pToColor As RgbColor = Nothing, Optional ByVal sName As String = "", Optional ByVal enuAlgor As esriColorRampAlgorithm = esriColorRampAlgorithm.esriCIELabAlgorithm) As IAlgorithmicColorRamp
        Dim i As Integer
        Dim bOk As Boolean
        Dim pColorRamp As IAlgorithmicColorRamp
        pColorRamp = New AlgorithmicColorRampClass

        If pFromColor Is Nothing Then
            pFromColor = pApUtils.GetRGBColor(0, 0, 255)
            pToColor = pApUtils.GetRGBColor(255, 0, 0)

        End If
        If nSize = 0 Then
            nSize = 25
        End If
        With pColorRamp
            .FromColor = pFromColor
            .ToColor = pToColor
            .Size = nSize
            .Algorithm = enuAlgor

            If sName <> "" Then
                .Name = sName
            End If
            .CreateRamp(bOk)

        End With
        Return pColorRamp

    End Function

    ''' <summary>
    ''' Gathers every row of one variable for one feature into a single new row of pTSTarget. Each
    ''' time string is looked up as an ApField tag, and that field's AliasName gives the target
    ''' column index, with -1 meaning no column. Empty values are written as nMissingValue. The
    ''' return is the number of cells written: 0 when no source row matches, in which case no row is
    ''' created, and -1 after any exception.
    ''' </summary>
    Private Function UpdatingTSValues4TypeFID(ByVal sDataType As String, ByVal sFeatureID As String, ByVal nMinValue As Double, ByVal nMaxValue As Double, ByVal nMissingValue As Double, ByVal pTSTable As ITable, ByVal pTSTarget As ITable, ByVal pApFields As ApFields) As Integer

        Dim nCount As Integer

        System.Windows.Forms.Application.DoEvents()
        Dim pRow As IRow
        Dim sTsTime As String
        Dim sTSValue As String
        Dim pField As ApField
        Dim pCursor As ICursor

        Try
            Dim pQueryFilter As IQueryFilter
            pQueryFilter = New QueryFilterClass
            Dim iTimeField As Short, iTSVALUE As Short
            iTimeField = pTSTable.Fields.FindField(FD_TSTIME)
            iTSVALUE = pTSTable.Fields.FindField(FD_TSValue)
            ' Both values go into the clause without quotes, so each must be numeric text for its
            ' field.
            pQueryFilter.WhereClause = TSVarIDField & "=" & sDataType & " AND " & m_pLinkField.ToField & "=" & sFeatureID
            Dim pTSRow As IRow
            pCursor = pTSTable.Search(pQueryFilter, False)
            pTSRow = pCursor.NextRow
            ' The target row is created only when at least one source row exists.
            If pTSRow IsNot Nothing Then
                pRow = pTSTarget.CreateRow()
                ' CInt requires the feature ID to be an integer string; otherwise the catch
                ' returns -1.
                pRow.Value(m_pLinkField.lToField) = CInt(sFeatureID)
                Do Until pTSRow Is Nothing
                    sTsTime = "" & pTSRow.Value(iTimeField)
                    If sTsTime <> "" Then
                        sTSValue = "" & pTSRow.Value(iTSVALUE)
                        pField = pApFields.GetApFieldByTagName(sTsTime)

                        If sTSValue <> "" Then
                            If pField IsNot Nothing Then
                                If pField.AliasName <> -1 Then
                                    nCount = nCount + 1
                                    pRow.Value(CInt(pField.AliasName)) = sTSValue
                                End If

                            End If
                            ' CDbl throws on non-numeric text. The exception ends the whole loop,
                            ' so the row is never stored.
                            If CDbl(sTSValue) > nMaxValue Then nMaxValue = CDbl(sTSValue)
                            If CDbl(sTSValue) < nMinValue Then nMinValue = CDbl(sTSValue)
                        Else
                            If pField IsNot Nothing Then
                                If pField.AliasName <> -1 Then
                                    nCount = nCount + 1
                                    pRow.Value(CInt(pField.AliasName)) = nMissingValue
                                End If
                            End If

                        End If

                    End If
                    pTSRow = pCursor.NextRow
                Loop
                ' The row is stored once, after every time step is written. An exception before
                ' this point leaves it unstored, and -1 is returned.
                pRow.Store()
            End If

        Catch eX As Exception
            ApConfigBasic.write2Log("UpdatingTSValues4TypeFID " & eX.Message, False)
            nCount = -1
        Finally
            ' Runs on both success and failure, releasing the COM cursor so the table is not held
            ' open.
            If pCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
        Return nCount
    End Function

    ''' <summary>
    ''' Returns a dCollection of value text keyed by time string for one variable and one feature.
    ''' Empty values become nMissingValue, and rows with no time are skipped. nMinValue and
    ''' nMaxValue are ByRef and are only widened, so the caller's starting values act as bounds. For
    ''' example, the defaults 0 and 0 with values 5 and 7 give min 0 and max 7. Errors are logged,
    ''' and whatever was gathered so far is returned.
    ''' </summary>
    Public Function GetTSValues4TypeFID(ByVal sDataType As String, ByVal sFeatureID As String, Optional ByRef nMinValue As Double = 0.0#, Optional ByRef nMaxValue As Double = 0.0#, Optional ByVal nMissingValue As Double = -9999.0#, Optional ByVal pTSTable As ITable = Nothing, Optional ByVal sWhereTime As String = "") As dCollection

        Dim nCount As Integer, sWHR As String
        Dim pTScursor As ICursor
        System.Windows.Forms.Application.DoEvents()

        Dim sTsTime As String
        Dim sTSValue As String
        Dim pdCol As dCollection

        pdCol = New dCollection

        Try
            Dim pQueryFilter As IQueryFilter
            pQueryFilter = New QueryFilterClass
            Dim pTSRow As IRow
            Dim iTimeField As Short, iTSVALUE As Short
            iTimeField = pTSTable.Fields.FindField(FD_TSTIME)
            iTSVALUE = pTSTable.Fields.FindField(FD_TSValue)
            ' sWhereTime is added as a raw SQL fragment joined with AND, so it must be a complete
            ' valid condition.
            If sWhereTime <> "" Then
                sWHR = TSVarIDField & "=" & sDataType & " AND " & m_pLinkField.ToField & "=" & sFeatureID & " AND " & sWhereTime
            Else
                sWHR = TSVarIDField & "=" & sDataType & " AND " & m_pLinkField.ToField & "=" & sFeatureID
            End If
            pQueryFilter.WhereClause = sWHR

            pTScursor = pTSTable.Search(pQueryFilter, False)
            pTSRow = pTScursor.NextRow



            Do Until pTSRow Is Nothing
                ' Errors here affect only the current row. Because Add runs before CDbl, a
                ' non-numeric value is still stored but leaves min and max unchanged.
                Try
                    sTsTime = "" & pTSRow.Value(iTimeField)
                    If sTsTime <> "" Then
                        sTSValue = "" & pTSRow.Value(iTSVALUE)
                        If sTSValue <> "" Then
                            nCount = nCount + 1
                            pdCol.Add(sTSValue, sTsTime)
                            If CDbl(sTSValue) > nMaxValue Then nMaxValue = CDbl(sTSValue)
                            If CDbl(sTSValue) < nMinValue Then nMinValue = CDbl(sTSValue)
                        Else
                            pdCol.Add(nMissingValue, sTsTime)
                        End If

                    End If
                Catch ex As Exception

                End Try
                pTSRow = pTScursor.NextRow
            Loop
        Catch eX As Exception
            ' Also reached when pTSTable is Nothing, because FindField fails; the collection is
            ' then returned empty.
            ApConfigBasic.write2Log("GetTSValues4TypeFID,-969 " & eX.Message, False)
        Finally
            If pTScursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTScursor)
                pTScursor = Nothing
            End If
        End Try

        Return pdCol

    End Function

    ''' <summary>
    ''' Returns a dCollection of values keyed by feature ID for one variable at one time step. Empty
    ''' values become nMissingValue. Work is done only when ISFGDB is true; otherwise pdCol stays
    ''' unassigned and Nothing is returned. Any error releases the cursor and also returns Nothing,
    ''' discarding any values already gathered.
    ''' </summary>
    Public Function GetTSValues4TypeTime(ByVal sDataType As String, ByVal sTimeStep As String, Optional ByVal sTimeStepPrefix As String = "#", Optional ByVal sTimeStepSuffix As String = "#", Optional ByVal nMinValue As Double = 0.0#, Optional ByVal nMaxValue As Double = 0.0#, Optional ByVal nMissingValue As Integer = -9999, Optional ByVal pTableTS As ITable = Nothing) As dCollection

        Dim nCount As Integer
        On Error GoTo dd
        System.Windows.Forms.Application.DoEvents()
        Dim pRow As IRow
        Dim sFID As String
        Dim pTsCursor As ICursor
        Dim sTSValue As String
        Dim pdCol As dCollection

        If ISFGDB Then   ''2014 -11-17 add for FGDB  
            pdCol = New dCollection

            Dim pQueryFilter As IQueryFilter
            pQueryFilter = New QueryFilterClass
            Dim iFID As Short, iTSVALUE As Short
            iFID = pTableTS.Fields.FindField(FD_FEATUREID)
            iTSVALUE = pTableTS.Fields.FindField(FD_TSValue)
            ' Single quotes inside the time step are doubled so the value stays inside its SQL
            ' string literal. For example, a'b becomes 'a''b'.
            pQueryFilter.WhereClause = TSVarIDField & "=" & sDataType & " AND " & TSTimeField & "='" & Replace(sTimeStep, "'", "''") & "'"
            Dim pTSRow As IRow

            pTsCursor = pTableTS.Search(pQueryFilter, False)
            pTSRow = pTsCursor.NextRow
            Do Until pTSRow Is Nothing
                sFID = "" & pTSRow.Value(iFID)
                If sFID <> "" Then
                    sTSValue = "" & pTSRow.Value(iTSVALUE)
                    If sTSValue <> "" Then
                        nCount = nCount + 1
                        pdCol.Add(sTSValue, sFID)
                        If CDbl(sTSValue) > nMaxValue Then nMaxValue = CDbl(sTSValue)
                        If CDbl(sTSValue) < nMinValue Then nMinValue = CDbl(sTSValue)
                    Else
                        pdCol.Add(nMissingValue, sFID)
                    End If

                End If
                pTSRow = pTsCursor.NextRow
            Loop
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pTsCursor)
            pTsCursor = Nothing
        End If

        Return pdCol

dd:
        If pTsCursor IsNot Nothing Then
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pTsCursor)
            pTsCursor = Nothing
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Applies a class-breaks renderer to pFeatureLayer, or to GetFeatureLayer() when none is
    ''' given, and sets the first legend heading to strMsg. The shape type and symbol size come from
    ''' the layer's feature class: intPointSize for points and intLineSize otherwise. The result is
    ''' True once the renderer is assigned. It is False when the layer or feature class is Nothing,
    ''' because Exit Function returns the default, or after an error.
    ''' </summary>
    Public Function SetLayerClassBreaksRenderer(ByVal DispFieldName As String, ByVal strMsg As String, ByVal nMaxValue As Double, ByVal nMinValue As Double, Optional ByVal nBreaksCount As Short = 10, Optional ByVal pFeatureLayer As IFeatureLayer = Nothing, Optional ByVal bAutoUpdate As Object = Nothing, Optional ByVal pStartColor As IRgbColor = Nothing, Optional ByVal pEndColor As IRgbColor = Nothing, Optional ByVal iShapeType As esriShapeType = esriShapeType.esriShapePolygon, Optional ByVal upRatio As Double = 0.1) As Boolean

        On Error GoTo ErrorHandle

        Dim pGeoFeatureLayer As IGeoFeatureLayer
        Dim pRenderer As IFeatureRenderer
        Dim pLegendInfo As ILegendInfo

        If pFeatureLayer Is Nothing Then
            pFeatureLayer = GetFeatureLayer()

        End If

        ' The renderer is read from and written to pFeatureLayer, which also supplies the
        ' feature class and shape type.
        pGeoFeatureLayer = pFeatureLayer
        pRenderer = pGeoFeatureLayer.Renderer
        If pStartColor Is Nothing Then
            pStartColor = pApUtils.GetRGBColor(0, 0, 255)
        End If
        If pEndColor Is Nothing Then
            pEndColor = pApUtils.GetRGBColor(255, 0, 0)
        End If

        Dim pColorRamp As IAlgorithmicColorRamp
        ' Colors default to blue-to-red, and the ramp has one color per data class using the
        ' shared iColorRampAlgorithm.
        pColorRamp = CreateColorRamp(nBreaksCount, pStartColor, pEndColor, "", iColorRampAlgorithm)


        Dim pFeatureClass As IFeatureClass
        Dim iIntervalPart As Double
        Dim bResults As Boolean
        Dim sFieldName As String
        Dim i As Short

        If Not pFeatureLayer Is Nothing Then
            pFeatureClass = pFeatureLayer.FeatureClass
            If Not pFeatureClass Is Nothing Then
                ' The shape type passed in is replaced by the feature class's real one.
                iShapeType = pFeatureClass.ShapeType


                Dim iSize As Short
                Dim pClassBreakRenderer As IClassBreaksRenderer
                If iShapeType = esriShapeType.esriShapeGeneralPoint Or iShapeType = esriShapeType.esriShapePoint Or iShapeType = esriShapeType.esriShapePointM Or iShapeType = esriShapeType.esriShapePointZ Or iShapeType = esriShapeType.esriShapePointZM Then
                    iSize = intPointSize
                Else
                    iSize = intLineSize
                End If

                If TypeOf pRenderer Is IClassBreaksRenderer Then
                    pClassBreakRenderer = pGeoFeatureLayer.Renderer
                    ' An existing class-breaks renderer is rebuilt only when bAutoUpdate is True.
                    ' If it is omitted, the old breaks are kept and only the heading changes.
                    If bAutoUpdate = True Then
                        bResults = SetClassBreaksRendererWithMissingValue(pClassBreakRenderer, DispFieldName, nBreaksCount, nMaxValue, nMinValue, pColorRamp, "-", NumberFormat, 0.0#, Nothing, iShapeType, iSize, upRatio)
                    End If
                Else
                    pClassBreakRenderer = New ClassBreaksRendererClass
                    ' Passing 0.0 as the missing value makes the helper derive one below the data
                    ' range.
                    bResults = SetClassBreaksRendererWithMissingValue(pClassBreakRenderer, DispFieldName, nBreaksCount, nMaxValue, nMinValue, pColorRamp, "-", NumberFormat, 0.0#, Nothing, iShapeType, iSize, upRatio)
                End If

                pGeoFeatureLayer.Renderer = pClassBreakRenderer

                pLegendInfo = pGeoFeatureLayer.Renderer
                If Not pLegendInfo Is Nothing Then
                    ' Writes the heading through the renderer's ILegendInfo, so it shows above the
                    ' classes in the table of contents.
                    pLegendInfo.LegendGroup(0).Heading = strMsg
                End If
                Return True
            End If
        End If

        Exit Function
ErrorHandle:
        Return False
    End Function

    ''' <summary>
    ''' Acts only in the geography phase and only when there is a message. bShowMsgText decides
    ''' whether to draw the text or erase it; On Error Resume Next keeps drawing failures from
    ''' spreading.
    ''' </summary>
    Private Sub ActiveViewEvents_AfterItemDraw(ByVal Index As Short, ByVal display As IDisplay, ByVal phase As esriDrawPhase)
        On Error Resume Next
        If phase <> esriDrawPhase.esriDPGeography Then Exit Sub
        If strMsg = "" Then Exit Sub

        If bShowMsgText Then
            DrawText(strMsg)
        Else
            EraseText(strMsg)
        End If
    End Sub

    ''' <summary>
    ''' Outlines the map's current visible extent with a red, 2-unit-wide hollow rectangle on the
    ''' screen display.
    ''' </summary>
    Private Sub DrawVisibleBound()
        Dim pSymbol As ISimpleFillSymbol
        Dim pVisibleBound As IEnvelope
        Dim pScreenDisplay As IScreenDisplay
        Dim pLineSymbol As ISimpleLineSymbol

        pSymbol = New SimpleFillSymbolClass
        pLineSymbol = New SimpleLineSymbolClass
        pLineSymbol.Color = pApUtils.GetRGBColor(255, 0, 0)
        pLineSymbol.Width = 2
        pLineSymbol.Style = esriSimpleLineStyle.esriSLSSolid

        pSymbol.Style = esriSimpleFillStyle.esriSFSHollow
        pSymbol.Outline = pLineSymbol

        pActiveView = pProgworkMgr.pMap

        pScreenDisplay = pActiveView.ScreenDisplay
        pVisibleBound = pScreenDisplay.DisplayTransformation.VisibleBounds
        pScreenDisplay.SetSymbol(pSymbol)
        pScreenDisplay.DrawRectangle(pVisibleBound)

    End Sub

    ''' <summary>
    ''' Draws sMsg near the upper-right corner of the visible extent using m_pTextSymbol, then
    ''' passes it to ShowMsg_Renamed. InitEvents must already have created the symbol. The scale
    ''' factors 20 and 20 and the margins sXMargin and sYMargin decide how far from the corner the
    ''' text starts.
    ''' </summary>
    Private Sub DrawText(ByVal sMsg As String)
        Dim pDisplay As IDisplay

        pActiveView = pProgworkMgr.pMap
        pDisplay = pActiveView.ScreenDisplay
        Dim pVisibleBound As IEnvelope
        pVisibleBound = pDisplay.DisplayTransformation.VisibleBounds
        Dim nX As Double, nY As Double
        If sMsg <> "" Then
            pLeadingPoint = New ESRI.ArcGIS.Geometry.Point
            pLeadingPoint = GetLeadingPoint(pDisplay, m_pTextSymbol, nX, nY, sMsg, 20, 20, sXMargin, sYMargin)

            If pLeadingPoint IsNot Nothing Then
                Dim pTextElms As ITextElement

                pDisplay.SetSymbol(m_pTextSymbol)

                pDisplay.DrawText(pLeadingPoint, sMsg)

                ShowMsg_Renamed(sMsg)
            End If
        End If

    End Sub

    Private Sub EraseText(ByVal sMsg As String)
    End Sub

    ''' <summary>
    ''' Turns verbose events off before dropping the map reference, reversing InitEvents.
    ''' </summary>
    Public Sub TerminateEvents()
        If strMsg <> "" Then
            EraseText(strMsg)
        End If
        If ActiveViewEvents IsNot Nothing Then
            CType(ActiveViewEvents, IViewManager).VerboseEvents = False
            ActiveViewEvents = Nothing
        End If
    End Sub

    Public Sub InitEvents()


        ' Per-item draw notifications come from the map only while IViewManager.VerboseEvents is
        ' true.
        CType(pProgworkMgr.pMap, IViewManager).VerboseEvents = True
        ActiveViewEvents = pProgworkMgr.pMap
        pActiveView = pProgworkMgr.pMap

        m_pTextSymbol = New TextSymbol

        Dim tfont As Font
        tfont = System.Windows.Forms.Control.DefaultFont.Clone

        m_pTextSymbol.HorizontalAlignment = esriTextHorizontalAlignment.esriTHALeft
        m_pTextSymbol.Angle = 0
        ' Size 15 matches the default font size that GetLeadingPoint divides by, so its scaling
        ' assumes this symbol.
        m_pTextSymbol.Size = 15
    End Sub

    ''' <summary>
    ''' Sets defaults that the other methods read: an empty message, text display on, point size 8,
    ''' line size 2, missing value -9999, and field names from their constants.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        iDebug = 1
        strMsg = ""
        bShowMsgText = True
        intPointSize = 8
        intLineSize = 2
        nTSMissingValue = -9999
        TSTimeField = FD_TSTIME
        TSVarIDVarDefField = FD_TSVARID_DEFVARTABLE
        TSVarIDField = FD_TSVARID
        TSVarNameField = FD_TSVARNAME
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    ''' <summary>
    ''' Drops the shared references, then releases the map events.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()

        oAdoCon = Nothing
        pApUtils = Nothing
        pProgworkMgr = Nothing
        TerminateEvents()

    End Sub

    ''' <summary>
    ''' Returns map units per screen pixel: the visible extent's width or height divided by the
    ''' device frame's pixel size. For example, 1000 map units across 500 pixels gives 2. A
    ''' zero-size frame yields infinity or NaN instead of an error.
    ''' </summary>
    Private Function GetSizeOfOnePixel(ByVal pMap As IMap, Optional ByVal bInXdir As Boolean = True) As Double


        Dim pDisplayTrans As IDisplayTransformation
        Dim pVisibleBound As IEnvelope
        Dim pDisplayRECT As tagRECT
        Dim lScreenSize As Integer
        Dim lMapSize As Double
        pDisplayTrans = CType(pMap, IActiveView).ScreenDisplay.DisplayTransformation
        pVisibleBound = pDisplayTrans.VisibleBounds
        pDisplayRECT = pDisplayTrans.DeviceFrame
        If bInXdir Then
            lScreenSize = pDisplayRECT.right - pDisplayRECT.left
            lMapSize = pVisibleBound.Width
        Else
            lScreenSize = pDisplayRECT.bottom - pDisplayRECT.top
            lMapSize = pVisibleBound.Height
        End If
        'calculate # map units represented by one screen pixel
        GetSizeOfOnePixel = lMapSize / lScreenSize
    End Function

    ''' <summary>
    ''' Builds an envelope from the leading point that GetLeadingPoint computes and the text extent
    ''' it returns through xOrig and yOrig. It returns Nothing when no point is found or an error
    ''' occurs.
    ''' </summary>
    Private Function GetTextEnvelop(ByVal pDisplay As IDisplay, ByVal pTextSymbol As ISimpleTextSymbol, Optional ByVal TextString As String = "TEST", Optional ByVal xAdjFact As Double = 1.0#, Optional ByVal yAdjFact As Double = 10.0#) As IEnvelope
        Dim xOrig As Double, yOrig As Double
        On Error GoTo ErrorHandle
        pLeadingPoint = GetLeadingPoint(pDisplay, pTextSymbol, xOrig, yOrig, TextString, xAdjFact, yAdjFact, sXMargin, sYMargin)
        Dim pNewEnvelope As IEnvelope
        If Not pLeadingPoint Is Nothing Then
            Dim X As Double
            Dim y As Double
            X = pLeadingPoint.X
            y = pLeadingPoint.Y
            Dim x2 As Double
            Dim y2 As Double
            x2 = X + xOrig
            y2 = y + yOrig
            pNewEnvelope = New EnvelopeClass
            Dim pNewPoint As IPoint
            pNewPoint = New PointClass
            pNewPoint.X = X
            pNewPoint.Y = y2
            pNewEnvelope.LowerLeft = pNewPoint
            pNewPoint = New PointClass
            pNewPoint.X = x2
            pNewPoint.Y = y
            pNewEnvelope.UpperRight = pNewPoint

            Return pNewEnvelope

        End If
        Exit Function

ErrorHandle:

    End Function

    ''' <summary>
    ''' Finds where text should start so it fits inside the upper-right corner. The measured text
    ''' size is multiplied by the adjustment factors, turned into map units (pixel size × size ÷
    ''' 15), and subtracted from XMax and YMax after scaling by the margins, which default to 1 when
    ''' 0. For example, width 40 × 20 = 800, with 2 units per pixel, gives 106.67 units, so x is
    ''' 1000 − 106.67. The result is clamped to XMin and YMin, and Nothing is returned on error.
    ''' </summary>
    Public Function GetLeadingPoint(ByVal pDisplay As IDisplay, ByVal pTextSymbol As ISimpleTextSymbol, ByRef nXLeng As Double, ByRef nYLeng As Double, ByVal strText As String, Optional ByVal xAdjFact As Double = 20, Optional ByVal yAdjFact As Double = 20, Optional ByVal xMargin As Single = 1, Optional ByVal yMargin As Single = 1) As IPoint

        On Error GoTo ErrorHandle
        Dim pPoint As IPoint
        Dim nXSize As Double, nYSize As Double
        Dim nXSizeOfOnePixel As Double, nYSizeOfOnePixel As Double
        Dim nDefaultFontSize As Double
        Dim pDisplayTrans As IDisplayTransformation
        Dim pVisibleBound As IEnvelope
        Dim xPt As Single, yPt As Single
        nDefaultFontSize = 15
        ' The text is measured on the display passed in, before pDisplay is replaced by the map's
        ' screen display for the bounds.
        pTextSymbol.GetTextSize(pDisplay.hDC, pDisplay.DisplayTransformation, strText, nXSize, nYSize)
        nXSizeOfOnePixel = GetSizeOfOnePixel(pProgworkMgr.pMap)
        nYSizeOfOnePixel = GetSizeOfOnePixel(pProgworkMgr.pMap, False)
        Dim nCharNum As Double
        nCharNum = Len(strText)
        pActiveView = pProgworkMgr.pMap
        pDisplay = pActiveView.ScreenDisplay

        Dim pVisibleBounds As IEnvelope
        pVisibleBounds = pDisplay.DisplayTransformation.VisibleBounds
        nXSize = nXSize * xAdjFact
        nYSize = nYSize * yAdjFact
        nXLeng = nXSizeOfOnePixel * nXSize / nDefaultFontSize
        nYLeng = nYSizeOfOnePixel * nYSize / nDefaultFontSize
        If xMargin = 0 Then
            xMargin = 1
        End If
        If yMargin = 0 Then
            yMargin = 1
        End If

        xPt = pVisibleBounds.XMax - nXLeng * xMargin
        yPt = pVisibleBounds.YMax - nYLeng * yMargin
        If xPt < pVisibleBounds.XMin Then
            xPt = pVisibleBounds.XMin
        End If
        If yPt < pVisibleBounds.YMin Then
            yPt = pVisibleBounds.YMin
        End If
        pPoint = New ESRI.ArcGIS.Geometry.Point
        pPoint.X = xPt
        pPoint.Y = yPt
        Return pPoint
ErrorHandle:

    End Function

End Class
End Namespace
