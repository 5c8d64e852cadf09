' Drives a profile window that plots a river line's elevation against distance along it in an
' upper chart and, when flow items are given, discharge against position for each return period in
' a lower chart. A caller first hands the program manager to init, then calls setPoints or
' setPointsFH with two parallel point collections: map X/Y vertices and distance/elevation pairs
' that also carry Z. Both must share count and order, because the mouse handlers index both with
' one vertex number. Moves and clicks on the upper chart hit-test its series and interpolate
' inside segments. They report coordinates, slopes and areas through the manager's message line
' and draw a named marker on the map. A return-period combo box rebuilds the lower chart and fills
' the lookup tables that the lower chart's click handler uses to describe the flow item under the
' cursor.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports System.IO
Imports Steema.TeeChart.Styles
Imports Steema.TeeChart
Imports Steema.TeeChart.Drawing
Imports System.Drawing.Drawing2D

''' <summary>
''' The mouse handlers treat TChart1 series 0 as the clickable vertices, series 1 as the line whose
''' clicked index is the start of a segment, and series 2 as the marker series (Points2). Any
''' flow-item series are added after these three, so anything that reorders the first three series
''' changes how every click is read.
''' </summary>
Public Class ApFormProfileWinAH
    ''' <summary>
    ''' Program manager set by init; every mouse handler does nothing while this is Nothing, so the
    ''' window is inert until init has run.
    ''' </summary>
    Dim pApProgMgr As ApProgworkMgr
    Dim pApp As ESRI.ArcGIS.Framework.IApplication
    Dim pMap As ESRI.ArcGIS.Carto.IMap
    Dim pActiveView As ESRI.ArcGIS.Carto.IActiveView
    Dim pUtils As ApUtilsGen
    ''' <summary>
    ''' Map coordinates of the profile vertices, parallel to m_cPointsZ: index k here is the same
    ''' vertex as index k there, and the marker and the export rely on this.
    ''' </summary>
    Dim cPoints As IPointCollection
    ''' <summary>
    ''' Set by TChart1_KeyDown and cleared by TChart1_KeyUp; while it is True, hovering moves the
    ''' marker on the chart and on the map.
    ''' </summary>
    Dim bShiftKeyDown As Boolean = False
    Dim bCtrlKeyDown As Boolean = False
    ''' <summary>
    ''' Red marker colour for the map graphic named "mvpnt"; it is built in init, so it stays
    ''' Nothing if init failed.
    ''' </summary>
    Dim pMoveColor As IRgbColor
    Dim pSplitColor As IRgbColor
    Dim sMsg As String
    Dim nSearch As Double
    ''' <summary>
    ''' Counts Shift presses seen by TChart1_KeyDown; it is only echoed in status messages.
    ''' </summary>
    Dim nTickCnt As Long
    ''' <summary>
    ''' Slope of the profile: setPoints stores the mean of (Z0 - Zk) / (Xk - X0) over later
    ''' vertices, and TChart1_MouseMove overwrites it with the slope from the first vertex to the
    ''' hover point. TChart1_MouseUp shows whichever value was written last.
    ''' </summary>
    Dim dSlp As Double
    ''' <summary>
    ''' Local slope around a clicked vertex or segment; -9999 marks "not computed", and the click
    ''' message leaves out "Slope(p)" while it holds that value.
    ''' </summary>
    Dim ddslp As Double
    Dim pPointStart As IPoint
    Dim pPointEnd As IPoint
    ''' <summary>
    ''' Highest Y and highest X among the plotted profile points; they start at Double.MinValue so
    ''' that the first point always replaces them.
    ''' </summary>
    Dim dMaxZ As Double = System.Double.MinValue
    Dim dMaxS As Double = System.Double.MinValue
    ''' <summary>
    ''' Cache for the closed polygon built by GetLineAreaTotal; setPoints and setPointsFH reset it
    ''' to Nothing so that the total area is rebuilt for a new profile.
    ''' </summary>
    Dim pAreaPolygon As IPolygon
    Dim dAreaTotal As Double
    Public bAllLayersOK As Boolean = False

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Call loadSampleData()

        ' Palette used to colour added profiles by series count; frmProfileWin_Shown later
        ' replaces it with a 35-entry list.
        m_lKnowColors = New List(Of System.Drawing.Color)
        m_lKnowColors.Add(Color.Red)
        m_lKnowColors.Add(Color.Blue)
        m_lKnowColors.Add(Color.Green)
        m_lKnowColors.Add(Color.Blue)
        m_lKnowColors.Add(Color.DarkGoldenrod)
        m_lKnowColors.Add(Color.DarkGreen)
        m_lKnowColors.Add(Color.DarkKhaki)
        m_lKnowColors.Add(Color.Brown)
        m_lKnowColors.Add(Color.Black)
        m_lKnowColors.Add(Color.BlueViolet)
        m_lKnowColors.Add(Color.Crimson)
        m_lKnowColors.Add(Color.DarkGoldenrod)
        m_lKnowColors.Add(Color.DarkGreen)
        m_lKnowColors.Add(Color.DarkKhaki)
        m_lKnowColors.Add(Color.DeepPink)
        m_lKnowColors.Add(Color.DarkViolet)
        m_lKnowColors.Add(Color.Firebrick)
        m_lKnowColors.Add(Color.DarkOrange)
        m_lKnowColors.Add(Color.ForestGreen)
        m_lKnowColors.Add(Color.DarkRed)
        m_lKnowColors.Add(Color.Purple)
        m_lKnowColors.Add(Color.Pink)
        m_lKnowColors.Add(Color.Plum)
        m_lKnowColors.Add(Color.Salmon)
        m_lKnowColors.Add(Color.RosyBrown)
        m_lKnowColors.Add(Color.Sienna)
        m_lKnowColors.Add(Color.Tomato)
        m_lKnowColors.Add(Color.Violet)
        m_lKnowColors.Add(Color.Teal)
        m_lKnowColors.Add(Color.SeaGreen)
        m_lKnowColors.Add(Color.SandyBrown)
        m_lKnowColors.Add(Color.MediumBlue)
        m_lKnowColors.Add(Color.MediumOrchid)
        m_lKnowColors.Add(Color.MediumPurple)
        m_lKnowColors.Add(Color.MediumSpringGreen)
        m_lKnowColors.Add(Color.MediumVioletRed)
        m_lKnowColors.Add(Color.Teal)
        m_lKnowColors.Add(Color.MidnightBlue)
        m_lKnowColors.Add(Color.OrangeRed)

    End Sub

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' Finds the flow-item record whose SeriesIndex equals a TChart1 series position. When nothing
    ''' matches, the loop ends without a Return, so the function yields Nothing, and TChart1_MouseUp
    ''' tests for that.
    ''' </summary>
    Private Function GetApChartSeries(SeriesIndex As Integer) As ApChartSeries
        For Each item As ApChartSeries In m_lApChartSeries
            If item.SeriesIndex = SeriesIndex Then
                Return item
            End If
        Next
    End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Drops the application reference when the form is disposed.
    ''' </summary>
    Private Sub frmProfileWin_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        pApp = Nothing
    End Sub

    ''' <summary>
    ''' On Load, builds 30 sample points with x = 1..30 and y = 20 - 0.002 * sqrt(x), so x = 4 gives
    ''' 19.996. The points go into fresh cPoints and m_cPointsZ collections and are appended to
    ''' Points1 and FastLine1, which are not cleared here.
    ''' </summary>
    Private Sub frmProfileWin_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim nx As Double, ny As Double
        Dim i As Long
        Dim pP As IPoint
        Dim pS1 As Series
        Dim pS2 As Series
        Try

            pS1 = Me.Points1
            pS2 = Me.FastLine1
            Dim pS3 As Series = Me.Points2   ' new current point that added by control clicking
            ' Clears the marker series so that no selection from earlier remains.
            pS3.Clear()

            cPoints = New PolylineClass

            m_cPointsZ = New PolylineClass
            For i = 1 To 30
                nx = i
                ny = 20 - 0.002 * nx ^ 0.5
                pS1.Add(nx, ny)
                pS2.Add(nx, ny)

                pP = New PointClass
                pP.X = nx
                pP.Y = ny
                cPoints.AddPoint(pP)
                m_cPointsZ.AddPoint(pP)
            Next

        Catch ex As Exception
            ' Load errors are shown in a message box, unlike loadSampleData, which ignores them.
            MsgBox("In ApFormProfileWinAH.load " + ex.ToString())

        End Try

    End Sub

    ''' <summary>
    ''' Same sample curve as the Load handler, run from the constructor so the charts and both point
    ''' collections are filled before any real profile arrives; errors are ignored.
    ''' </summary>
    Private Sub loadSampleData()
        Dim nx As Double, ny As Double
        Dim i As Long
        Dim pP As IPoint
        Dim pS1 As Series
        Dim pS2 As Series
        Try

            pS1 = Me.Points1
            pS2 = Me.FastLine1
            Dim pS3 As Series = Me.Points2   ' new current point that added by control clicking
            pS3.Clear()

            cPoints = New PolylineClass

            m_cPointsZ = New PolylineClass
            For i = 1 To 30
                nx = i
                ny = 20 - 0.002 * nx ^ 0.5
                pS1.Add(nx, ny)
                pS2.Add(nx, ny)

                pP = New PointClass
                pP.X = nx
                pP.Y = ny
                cPoints.AddPoint(pP)
                m_cPointsZ.AddPoint(pP)
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Copies application, map and colours from the program manager. pActiveView is the same map
    ''' object seen through IActiveView, which the handlers use to refresh the map after removing
    ''' markers. Any failure is swallowed and leaves these fields Nothing.
    ''' </summary>
    Public Sub init(pApProgMgrIn As ApProgworkMgr, nSearchIn As Double)

        Try

            pApProgMgr = pApProgMgrIn
            pApp = pApProgMgr.pApp
            pMap = pApProgMgr.pMap
            pActiveView = pMap
            pMoveColor = pApProgMgr.pUtils.GetRGBColor(255, 10, 10)
            pSplitColor = pApProgMgr.pUtils.GetRGBColor(20, 10, 255)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Loads a profile with flow data. With bAdd False it replaces the base profile, computes the
    ''' mean slope and the extremes, and adds one TChart1 series pair per return period from
    ''' dApFlowItems. It then builds the lower-chart series from dApFlowItemQ, but only for return
    ''' periods also found in dApFlowItems. With bAdd True it only appends another coloured line for
    ''' cPointsZIn. Errors anywhere are logged through ApConfig.Write2Log, not raised.
    ''' </summary>
    Public Sub setPoints(cPointsZIn As IPointCollection, cPointsIn As IPointCollection, dApFlowItems As Dictionary(Of Integer, List(Of ApFlowItem)), dApFlowItemQ As Dictionary(Of Integer, List(Of ApFlowItem)), Optional bAdd As Boolean = False)
        ' Forces GetLineAreaTotal to rebuild the area polygon for the new data on the next
        ' Ctrl-hover.
        pAreaPolygon = Nothing
        Dim i As Integer, n As Integer, t As Integer
        Dim pS1 As Series
        Dim pS2 As Series
        Dim pPOint As IPoint
        Dim pP2 As ESRI.ArcGIS.Geometry.Point
        Dim ndisX As Double
        Dim nDisY As Double
        Dim pCln As IClone
        Dim index As Integer
        Dim sList As List(Of String) = New List(Of String)
        ' Both dictionaries are replaced below in any case; they are keyed by return period and
        ' feed cboReturnYear_SelectedIndexChanged.
        If m_dSeriesLine IsNot Nothing Then
            m_dSeriesLine = Nothing
        End If
        If m_dSeriesPoint IsNot Nothing Then
            m_dSeriesPoint = Nothing
        End If

        m_dSeriesLine = New Dictionary(Of Integer, Steema.TeeChart.Styles.Line)
        m_dSeriesPoint = New Dictionary(Of Integer, Points)
        m_lSeriesToCheck = New List(Of Integer)
        m_lSeriesToCheck2 = New List(Of Integer)
        ' Shows the lower panel, which holds the discharge chart; setPointsFH collapses it.
        Me.SplitContainer1.Panel2Collapsed = False
        Me.Text = "River Q/Z Profile"

        ' Removes the old selection both from the chart and from the map, where the marker is a
        ' graphic named "mvpnt".
        If Me.Points2 IsNot Nothing Then
            Me.Points2.Clear()
            pApProgMgr.pUtils.RemoveElementsByName(pMap, "mvpnt")
            pActiveView.Refresh()
        End If

        Try
            If bAdd = False Then

                Me.dMaxZ = System.Double.MinValue
                Me.dMaxS = System.Double.MinValue

                Me.ddslp = -9999

                n = Me.TChart1.Series.Count

                ' Keeps the first three series (indices 0 to 2) and removes the rest from the end
                ' down so that indices do not shift during removal; with 6 series, indices 5, 4
                ' and 3 go. With exactly 3 series the loop runs zero times.
                If n > 2 Then
                    For i = n - 1 To 3 Step -1
                        Me.TChart1.Series.RemoveAt(i)
                    Next
                End If

                ' The two collections are kept by reference, so the mouse handlers see the
                ' caller's current points.
                cPoints = cPointsIn
                m_cPointsZ = cPointsZIn

                pS1 = Me.Points1
                pS2 = Me.FastLine1
                pS2.Color = Color.Brown
                pS1.Clear()
                pS2.Clear()

                n = m_cPointsZ.PointCount
                Me.dSlp = 0
                t = 0
                ' pP2 stays a clone of vertex 0, so each term is the slope from the first vertex
                ' to vertex k. For X = 0, 10, 20 and Z = 100, 98, 95 the terms are 0.2 and 0.25,
                ' and after the division below dSlp is 0.225. Vertices with the same X as vertex 0
                ' are skipped so that no division by zero happens.
                For i = 0 To n - 1
                    pPOint = m_cPointsZ.Point(i)
                    pCln = pPOint
                    If i = 0 Then
                        pP2 = pCln.Clone
                    Else
                        ndisX = pPOint.X - pP2.X
                        nDisY = pP2.Z - pPOint.Z
                        If ndisX <> 0 Then
                            dSlp = dSlp + (nDisY / ndisX)
                            t = t + 1
                        End If
                    End If
                    ' The chart plots X (distance) against Y (elevation), while the slope above
                    ' uses Z, so both coordinates must be filled by the caller.
                    pS1.Add(pPOint.X, pPOint.Y)
                    pS2.Add(pPOint.X, pPOint.Y)
                    If dMaxZ < pPOint.Y Then
                        dMaxZ = pPOint.Y
                    End If

                    If dMaxS < pPOint.X Then
                        dMaxS = pPOint.X
                    End If
                Next i

                ' For each return period the flow items are sorted by BasePointPosition. A
                ' connecting line is built only when there are at least two items, and a points
                ' series is always built. sList records every key so the lower chart below can be
                ' limited to these periods.
                m_lApChartSeries = New List(Of ApChartSeries)
                If dApFlowItems IsNot Nothing Then
                    For Each nIndex In dApFlowItems.Keys
                        Try
                            sList.Add(CStr(nIndex))
                            Dim lFlowItemsTmp As List(Of ApFlowItem) = dApFlowItems(nIndex)
                            ' Empty or Nothing lists for a key add no series and no record.
                            If lFlowItemsTmp IsNot Nothing AndAlso lFlowItemsTmp.Count > 0 Then
                                Dim index2 As Integer = 0
                                Dim nCount As Integer = lFlowItemsTmp.Count
                                If nCount > 0 Then
                                    Dim lApFlowItems As List(Of ApFlowItem) = lFlowItemsTmp.OrderBy(Function(o) o.BasePointPosition).ToList
                                    ' only add a line between the first and 2nd flowitem (e.g. 10 and 25 yr flow-lines) and not between a/c position of ApR and pos of a flow line 
                                    ' this needs to be extended to a/c for the case where we have also B-value lines, as here the A-value line is skipped and the line is then spanned between ApR and Flow line 
                                    Dim aLine As Steema.TeeChart.Styles.Line
                                    Dim aPoints As Points
                                    Dim pFirstItem As ApFlowItem
                                    For Each apFlow As ApFlowItem In lApFlowItems

                                        ' The first item creates the series and takes its colour;
                                        ' later items only add points, so every item of one return
                                        ' period shares the first item's LineColor.
                                        If index2 = 0 Then
                                            pFirstItem = apFlow
                                            If nCount > 1 Then
                                                aLine = New Steema.TeeChart.Styles.Line
                                                aLine.Color = apFlow.LineColor
                                                aLine.ColorEachLine = True
                                                aLine.LineHeight = 6
                                            End If
                                            aPoints = New Points
                                            aPoints.Color = pFirstItem.LineColor
                                            aPoints.Pointer.Style = PointerStyles.Circle
                                            aPoints.Pointer.HorizSize = 4
                                            aPoints.Pointer.VertSize = 4

                                            If nCount > 1 Then
                                                aLine.Add(pFirstItem.BasePointPosition, pFirstItem.ZValue)
                                            End If
                                            aPoints.Add(pFirstItem.BasePointPosition, pFirstItem.ZValue)
                                        Else
                                            If nCount > 1 Then
                                                aLine.Add(apFlow.BasePointPosition, apFlow.ZValue)
                                            End If
                                            aPoints.Add(apFlow.BasePointPosition, apFlow.ZValue)
                                        End If
                                        index2 = index2 + 1
                                    Next apFlow
                                    If nCount > 1 Then
                                        Me.TChart1.Series.Add(aLine)
                                    End If

                                    ' index is read after the line is added but before the points
                                    ' series is, so it is the position the points series gets when
                                    ' it is appended below. That position is what m_lSeriesToCheck
                                    ' and ApChartSeries.SeriesIndex hold, which lets the mouse
                                    ' handlers map a hit back to this list of flow items.
                                    index = Me.TChart1.Series.Count
                                    m_lSeriesToCheck.Add(index)
                                    Dim cs As New ApChartSeries
                                    cs.SeriesIndex = index
                                    cs.ReturnYear = nIndex
                                    cs.lApFlowItems = lApFlowItems
                                    m_lApChartSeries.Add(cs)
                                    Me.TChart1.Series.Add(aPoints)

                                End If
                            End If
                        Catch ex As Exception
                            ' A failure for one return period is logged and the loop moves on to
                            ' the next key.
                            ApConfig.Write2Log(Me.GetType.ToString() & ", " & ex.ToString(), False, -1, True, "", Nothing)
                        End Try
                    Next nIndex
                End If

                ' With an empty collection n is 0 and these lookups fail, so the outer Catch logs
                ' it; the series built above stay on the chart.
                Me.pPointStart = m_cPointsZ.Point(0)
                Me.pPointEnd = m_cPointsZ.Point(n - 1)

                If t > 0 Then
                    Me.dSlp = Me.dSlp / t
                End If

                ' Units are appended only while the title is exactly "Distance", so after the
                ' first successful call the title no longer matches and the unit suffix is not
                ' added twice. An empty unit name leaves the titles unchanged.
                If Me.TChart1.Axes.Bottom.Title.Text = "Distance" Then
                    Try
                        m_sUnitName = ApConfigProfilorAH.GetMapUnitsName(pMap.MapUnits, False)
                        If m_sUnitName <> "" Then
                            Me.TChart1.Axes.Bottom.Title.Text = "Distance (" & m_sUnitName & ")"
                            Me.TChart1.Axes.Left.Title.Text = "Elevation (" & m_sUnitName & ")"
                            Me.TChart1.Axes.Bottom.Visible = True
                            Me.TChart1.Axes.Left.Visible = True
                        End If
                    Catch ex As Exception
                    End Try
                End If

                m_dApChartSeries = New Dictionary(Of Integer, ApChartSeries)
                ' Each kept return period gets a Q-against-position line and points pair, stored
                ' by key rather than added to TChart2 directly; cboReturnYear_SelectedIndexChanged
                ' puts them on the chart.
                If dApFlowItemQ IsNot Nothing Then
                    Me.TChart2.Series.Clear()
                    Me.cboReturnYear.Items.Clear()
                    Me.cboReturnYear.Items.Add("All")
                    Dim cI = 0
                    For Each nIndex In dApFlowItemQ.Keys
                        ' Keys present only in dApFlowItemQ are skipped, so both charts show the
                        ' same set of return periods.
                        If sList.Contains(CStr(nIndex)) Then
                            Dim lFlow As List(Of ApFlowItem) = dApFlowItemQ(nIndex)
                            Dim lFlowItems = lFlow.OrderBy(Function(o) o.BasePointPosition).ToList
                            Dim pPoints As Points
                            Dim pline As Steema.TeeChart.Styles.Line
                            cI = 0
                            For Each apFlow As ApFlowItem In lFlowItems

                                If cI = 0 Then
                                    pPoints = New Points
                                    pPoints.Color = apFlow.LineColor
                                    pPoints.Pointer.Style = PointerStyles.Circle
                                    pPoints.Pointer.HorizSize = 4
                                    pPoints.Pointer.VertSize = 4
                                    pline = New Steema.TeeChart.Styles.Line
                                    pline.Color = apFlow.LineColor
                                    pline.ColorEachLine = True
                                    pline.LineHeight = 6
                                End If

                                pline.Add(apFlow.BasePointPosition, apFlow.QValue)
                                pPoints.Add(apFlow.BasePointPosition, apFlow.QValue)
                                cI = cI + 1
                            Next apFlow
                            Dim cs As New ApChartSeries
                            ' SeriesIndex here is the ordinal of this return period among the
                            ' stored ones (0, 1, 2 ...), taken before the Add below; lookups on
                            ' the lower chart use the return period key instead.
                            cs.SeriesIndex = m_dSeriesPoint.Count
                            cs.ReturnYear = nIndex
                            cs.lApFlowItems = lFlowItems
                            pline.Visible = True
                            m_dSeriesLine.Add(nIndex, pline)
                            m_dSeriesPoint.Add(nIndex, pPoints)
                            Me.cboReturnYear.Items.Add(nIndex)

                            m_dApChartSeries.Add(nIndex, cs)

                        End If

                    Next
                    ' Entry 0 is always "All", so this selects it and, through
                    ' SelectedIndexChanged, fills TChart2 with every stored return period.
                    If Me.cboReturnYear.Items.Count > 0 Then
                        Me.cboReturnYear.SelectedIndex = 0
                    End If
                    TChart2.Axes.Bottom.Title.Text = Me.TChart1.Axes.Bottom.Title.Text
                    TChart2.Axes.Bottom.Visible = True
                    TChart2.Axes.Left.Visible = True
                End If
            Else
                ' Add mode: colour comes from the palette by current series count, wrapping once.
                ' With 35 colours and 37 series, entry 2 is used. dMaxZ is reset, but dMaxS and
                ' dSlp carry on from earlier calls.
                If m_lKnowColors Is Nothing Then
                    Call InitKnownColors()
                End If
                Dim nColor As System.Drawing.Color
                n = cPointsZIn.PointCount
                Me.dMaxZ = System.Double.MinValue
                Me.ddslp = -9999

                Dim nAddSeries As Integer = Me.TChart1.Series.Count

                If nAddSeries >= m_lKnowColors.Count Then
                    nColor = m_lKnowColors.Item(nAddSeries - m_lKnowColors.Count)
                Else
                    nColor = m_lKnowColors.Item(nAddSeries)
                End If

                Dim pL As New Steema.TeeChart.Styles.Line
                pL.Color = nColor
                pL.ColorEachLine = True
                pL.LineHeight = 6
                pS2 = pL

                ' Sets the pen width through the Line type, since pS2 is declared as the general
                ' Series type.
                CType(pS2, Steema.TeeChart.Styles.Line).LinePen.Width = 2
                t = 0
                For i = 0 To n - 1
                    pPOint = cPointsZIn.Point(i)
                    pCln = pPOint
                    If i = 0 Then
                        pP2 = pCln.Clone
                    Else
                        ndisX = pPOint.X - pP2.X
                        nDisY = pP2.Z - pPOint.Z
                        If ndisX <> 0 Then
                            Me.dSlp = dSlp + (nDisY / ndisX)
                            t = t + 1
                        End If
                    End If
                    pS2.Add(pPOint.X, pPOint.Y)
                    If dMaxZ < pPOint.Y Then
                        dMaxZ = pPOint.Y
                    End If

                    If dMaxS < pPOint.X Then
                        dMaxS = pPOint.X
                    End If
                Next i

                Me.TChart1.Series.Add(pS2)
            End If
            Me.TChart1.Refresh()
            Me.TChart2.Refresh()

        Catch ex As Exception
            ApConfig.Write2Log(Me.GetType.ToString() & ", " & ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the 35-colour palette; setPoints calls it when no palette exists yet.
    ''' </summary>
    Public Sub InitKnownColors()
        m_lKnowColors = New List(Of System.Drawing.Color)
        m_lKnowColors.Add(Color.Red)
        m_lKnowColors.Add(Color.Blue)
        m_lKnowColors.Add(Color.Green)
        m_lKnowColors.Add(Color.Black)
        m_lKnowColors.Add(Color.BlueViolet)
        m_lKnowColors.Add(Color.Brown)
        m_lKnowColors.Add(Color.Crimson)
        m_lKnowColors.Add(Color.DarkGoldenrod)
        m_lKnowColors.Add(Color.DarkGreen)
        m_lKnowColors.Add(Color.DarkKhaki)
        m_lKnowColors.Add(Color.DeepPink)
        m_lKnowColors.Add(Color.DarkViolet)
        m_lKnowColors.Add(Color.Firebrick)
        m_lKnowColors.Add(Color.DarkOrange)
        m_lKnowColors.Add(Color.ForestGreen)
        m_lKnowColors.Add(Color.DarkRed)
        m_lKnowColors.Add(Color.Purple)
        m_lKnowColors.Add(Color.Pink)
        m_lKnowColors.Add(Color.Plum)
        m_lKnowColors.Add(Color.Salmon)
        m_lKnowColors.Add(Color.RosyBrown)
        m_lKnowColors.Add(Color.Sienna)
        m_lKnowColors.Add(Color.Tomato)
        m_lKnowColors.Add(Color.Violet)
        m_lKnowColors.Add(Color.Teal)
        m_lKnowColors.Add(Color.SeaGreen)
        m_lKnowColors.Add(Color.SandyBrown)
        m_lKnowColors.Add(Color.MediumBlue)
        m_lKnowColors.Add(Color.MediumOrchid)
        m_lKnowColors.Add(Color.MediumPurple)
        m_lKnowColors.Add(Color.MediumSpringGreen)
        m_lKnowColors.Add(Color.MediumVioletRed)
        m_lKnowColors.Add(Color.Teal)
        m_lKnowColors.Add(Color.MidnightBlue)
        m_lKnowColors.Add(Color.OrangeRed)
    End Sub

    ''' <summary>
    ''' Colour list indexed by series count when profiles are added; public, so callers can replace
    ''' it.
    ''' </summary>
    Public m_lKnowColors As List(Of System.Drawing.Color)
    ''' <summary>
    ''' Lower-chart Q line series keyed by return period; filled in setPoints.
    ''' </summary>
    Private m_dSeriesLine As Dictionary(Of Integer, Steema.TeeChart.Styles.Line)
    ' containing data
    Private m_cPointsZ As IPointCollection
    ''' <summary>
    ''' Lower-chart Q points series keyed by return period; filled in setPoints.
    ''' </summary>
    Private m_dSeriesPoint As Dictionary(Of Integer, Steema.TeeChart.Styles.Points)
    ''' <summary>
    ''' TChart1 positions of the flow-item points series, tested by the upper chart's mouse
    ''' handlers.
    ''' </summary>
    Dim m_lSeriesToCheck As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' TChart2 positions currently on the lower chart, rebuilt by
    ''' cboReturnYear_SelectedIndexChanged and tested by the lower chart's mouse handlers.
    ''' </summary>
    Dim m_lSeriesToCheck2 As List(Of Integer) = New List(Of Integer)
    ''' <summary>
    ''' Upper-chart flow-item records, matched by SeriesIndex in GetApChartSeries.
    ''' </summary>
    Public m_lApChartSeries As List(Of ApChartSeries)
    ''' <summary>
    ''' Lower-chart flow-item records keyed by return period, read by TChart2_MouseUp.
    ''' </summary>
    Public m_dApChartSeries As Dictionary(Of Integer, ApChartSeries)
    Public m_sUnitName As String = ""


    ''' <summary>
    ''' Live hover readout. It hit-tests the vertex, line and marker series and then every flow-item
    ''' series to set the cursor shape. On a vertex or a line segment it finds the map point and
    ''' profile point under the cursor, computes slope and relative position, and sends them to the
    ''' status line. With Shift down it also moves the marker; with Ctrl down it adds area figures.
    ''' Clicked returns the point index under the pixel, or -1.
    ''' </summary>
    Private Sub TChart1_MouseMove(sender As Object, e As MouseEventArgs) Handles TChart1.MouseMove
        Dim i As Integer, n As Integer
        Dim pPoint As IPoint, pPoint1 As IPoint
        Dim sMsg As String
        Dim ptPos As System.Drawing.Point
        Dim nx As Double
        Dim ndisX As Double
        Dim pPoint2 As IPoint
        Dim pPoint3 As IPoint
        Dim ndt As Double
        Dim ndds As Double
        Dim pPointI As IPoint
        Dim bisSameDirection As Integer
        If pApProgMgr IsNot Nothing Then

            Try
                ndisX = 0
                pPoint = Nothing
                pPoint1 = Nothing
                ' The first profile vertex is the origin for the hover slope below.
                pPointI = m_cPointsZ.Point(0)

                ptPos = New System.Drawing.Point(e.X, e.Y)

                n = Me.TChart1.Series(0).Clicked(ptPos)
                i = Me.TChart1.Series(1).Clicked(ptPos)
                bisSameDirection = Me.TChart1.Series(2).Clicked(ptPos)
                Dim bMultiSeriesChecked As Integer = -1
                ' Stops at the first flow-item series hit; an error while testing one is reported
                ' and the loop goes on.
                For Each it As Integer In m_lSeriesToCheck
                    Try
                        bMultiSeriesChecked = Me.TChart1.Series(it).Clicked(ptPos)
                        If bMultiSeriesChecked >= 0 Then
                            Exit For
                        End If
                    Catch ex As Exception
                        pApProgMgr.SetMsg(Me.sMsg)
                    End Try
                Next
                ' Manage the Cursor Shape
                If n >= 0 Or i >= 0 Or bisSameDirection >= 0 Or bMultiSeriesChecked >= 0 Then
                    Me.Cursor = Cursors.Cross
                Else
                    Me.Cursor = Cursors.Default
                End If

                ' Hovering only over the marker series prompts that a click removes it;
                ' TChart1_MouseUp does the removal.
                If n < 0 And i < 0 And bisSameDirection >= 0 Then
                    pApProgMgr.SetMsg("Click on the point to remove it. ")
                End If

                If n >= 0 Or i >= 0 Then
                    If n >= 0 Then
                        pPoint = cPoints.Point(n)
                        pPoint1 = m_cPointsZ.Point(n)
                    Else
                        ' A line hit at index i means the cursor lies on the segment from vertex i
                        ' to i + 1, so the last index has no segment after it and is skipped. ndt
                        ' is the fraction along that segment: vertices at X = 10 and X = 20 with
                        ' the cursor at 12.5 give 0.25. The same fraction is applied to the map
                        ' segment in cPoints.
                        If i < Me.TChart1.Series(1).Count - 1 Then
                            nx = Me.TChart1.Series(1).XScreenToValue(e.X)
                            pPoint2 = m_cPointsZ.Point(i)
                            pPoint3 = m_cPointsZ.Point(i + 1)
                            ' Segments with no length in X are skipped, which leaves pPoint
                            ' Nothing and so produces no message.
                            If (pPoint3.X - pPoint2.X <> 0) Then
                                ndt = (nx - pPoint2.X) / (pPoint3.X - pPoint2.X)
                                pPoint1 = New PointClass
                                pPoint1.X = pPoint2.X + (pPoint3.X - pPoint2.X) * ndt
                                pPoint1.Y = pPoint2.Y + (pPoint3.Y - pPoint2.Y) * ndt

                                pPoint2 = cPoints.Point(i)
                                pPoint3 = cPoints.Point(i + 1)
                                pPoint = New PointClass
                                pPoint.X = pPoint2.X + (pPoint3.X - pPoint2.X) * ndt
                                pPoint.Y = pPoint2.Y + (pPoint3.Y - pPoint2.Y) * ndt
                            End If
                        End If

                    End If
                End If

                Dim kb As Microsoft.VisualBasic.Devices.Keyboard = New Microsoft.VisualBasic.Devices.Keyboard

                If pPoint IsNot Nothing Then
                    sMsg = "x=" & Format(pPoint.X, "0.0000") & ", y=" & Format(pPoint.Y, "0.0000")
                    sMsg = sMsg & " Distance=" & Format(pPoint1.X, "0.00") & " Elevation=" & Format(pPoint1.Y, "0.00")
                    ' Shift state comes from TChart1_KeyDown, so the chart must have keyboard
                    ' focus for the marker to follow the cursor.
                    If bShiftKeyDown = True Then
                        Me.Points2.Clear()
                        Me.Points2.Add(pPoint1.X, pPoint1.Y)
                        pApProgMgr.pUtils.AddGraphicPoint(pPoint, pMap, 8, pMoveColor, 0, "mvpnt", True, 0, True)

                    End If
                    ' Hover slope is the rise from vertex 0 to the hover point over the distance,
                    ' or 0 when the hover point is not to the right of vertex 0. ndds is the
                    ' fraction of the distance from start to end and ndt the fraction of the
                    ' start-to-end elevation drop still left. With start (0,100), end (200,80) and
                    ' hover (50,95): ndds = 0.25 and ndt = 0.75.
                    If pPointStart IsNot Nothing And pPointEnd IsNot Nothing Then
                        If pPoint1.X - pPointI.X > 0 Then
                            Me.dSlp = (pPoint1.Y - pPointI.Y) / (pPoint1.X - pPointI.X)
                        Else
                            Me.dSlp = 0
                        End If
                        ndt = pPointStart.Y - pPointEnd.Y

                        ndds = pPointEnd.X - pPointStart.X
                        If ndt <> 0 And ndds <> 0 Then
                            ndt = (pPoint1.Y - pPointEnd.Y) / ndt
                            ndds = (pPoint1.X - pPointStart.X) / ndds
                        End If

                    End If
                    sMsg = sMsg + " Slope=" + Format(Me.dSlp, "0.000")

                    If pPoint1 Is Nothing Then
                        sMsg = sMsg + " ( n=" & m_cPointsZ.PointCount & ", r=" + Format(ndds, "0.000") & ", rz=" + Format(ndt, "0.000") & ")"
                    Else
                        ' Ctrl is read from the keyboard device here, not from bCtrlKeyDown.
                        If kb.CtrlKeyDown = True Then
                            Dim ndtl As Long = Now.Ticks
                            ' The closed profile polygon is built once and cached in pAreaPolygon
                            ' until setPoints or setPointsFH resets it.
                            If pAreaPolygon Is Nothing Then
                                dAreaTotal = Math.Abs(Me.GetLineAreaTotal(m_cPointsZ))
                            End If

                            ' Area without vertex i (the segment index from series 1). The
                            ' difference from the total is how much that vertex adds. When i is -1
                            ' because only a vertex was hit, the removal fails and GetAreaWOPoint
                            ' returns 0.
                            Dim nArea2 As Double = Me.GetAreaWOPoint(Me.pAreaPolygon, i)
                            nArea2 = Math.Abs(nArea2)
                            Dim dAreaDiff = dAreaTotal - nArea2
                            ' ndtl is the tick count taken before the area work, and 10000000 is
                            ' the number of 100-nanosecond ticks in a second, passed on to
                            ' ApConfigBasic.GetDSMsg.
                            sMsg = sMsg + " ( n=" & m_cPointsZ.PointCount & ", r=" + Format(ndds, "0.000") & ", rz=" + Format(ndt, "0.000") & ", area=" + Format(dAreaTotal, "0.000") + " dZMax=" + Format(dMaxZ, "0.00") + ", deta(T-C)=" + Format(dAreaDiff, "0.000") + ",dt=" + ApConfigBasic.GetDSMsg(ndtl, -1, 10000000, "0.00", "s") & ")"
                        Else
                            sMsg = sMsg + " ( n=" & m_cPointsZ.PointCount & ", r=" + Format(ndds, "0.000") & ", rz=" + Format(ndt, "0.000") & ")"
                        End If
                    End If
                    pApProgMgr.SetMsg(sMsg)
                End If
            Catch ex As Exception
                pApProgMgr.SetMsg("Chart_MouseMove: " + ex.ToString())
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Key 16 is the Shift key code. The bShiftKeyDown guard keeps auto-repeat KeyDown events from
    ''' raising nTickCnt again while the key is held. Key 17 is the Control key code.
    ''' </summary>
    Private Sub TChart1_KeyDown(sender As Object, e As KeyEventArgs) Handles TChart1.KeyDown
        If bShiftKeyDown = False Then
            If e.KeyValue = 16 Then
                bShiftKeyDown = True
                nTickCnt += 1
                pApProgMgr.SetMsg("From TChart1_KeyDown: nTickcnt=" + nTickCnt.ToString())
            End If
        End If

        If e.KeyValue = 17 Then ' control key down
            bCtrlKeyDown = True
        End If

    End Sub

    ''' <summary>
    ''' Releasing Shift stops the hover marker from moving. The handler is removed and added again,
    ''' which leaves the number of KeyDown subscriptions unchanged.
    ''' </summary>
    Private Sub TChart1_KeyUp(sender As Object, e As KeyEventArgs) Handles TChart1.KeyUp
        If e.KeyValue = 16 Then
            RemoveHandler Me.TChart1.KeyDown, AddressOf Me.TChart1_KeyDown
            AddHandler Me.TChart1.KeyDown, AddressOf Me.TChart1_KeyDown
            pApProgMgr.SetMsg("From TChart1_KeyUp: nTickcnt=" + nTickCnt.ToString())

            bShiftKeyDown = False
        End If

    End Sub

    ''' <summary>
    ''' Click handler for the upper chart. A flow-item series hit reports that item and returns at
    ''' once, so none of the later logic runs. A marker-only hit offers to clear the selection. A
    ''' vertex or segment hit places the marker and reports position and slopes. Right-click with
    ''' Shift then offers to export the profile to a text file.
    ''' </summary>
    Private Sub TChart1_MouseUp(sender As Object, e As MouseEventArgs) Handles TChart1.MouseUp
        Dim i As Integer, n As Integer
        Dim pPoint As IPoint, pPoint1 As IPoint
        Dim sMsg As String
        Dim pWorkspc As IWorkspace = Nothing
        Dim bEditorStarted As Boolean

        If pApProgMgr IsNot Nothing Then

            Try
                ddslp = -9999
                Dim ndisX As Double = 0
                Dim nx As Double
                Dim pPoint2 As IPoint = Nothing
                Dim pPoint3 As IPoint = Nothing
                Dim ndt As Double
                pPoint = Nothing
                pPoint1 = Nothing
                bEditorStarted = False

                Dim ptPos As System.Drawing.Point = New System.Drawing.Point(e.X, e.Y)

                n = Me.TChart1.Series(0).Clicked(ptPos)
                i = Me.TChart1.Series(1).Clicked(ptPos)
                Dim bDef As Integer = Me.TChart1.Series(2).Clicked(ptPos)
                Dim bMultiSeriesChecked As Integer = -1
                ' m_lSeriesToCheck holds flow-item points-series positions, so GetApChartSeries
                ' finds the record whose flow items line up with the point index the click
                ' returned.
                For Each it As Integer In m_lSeriesToCheck
                    Try
                        bMultiSeriesChecked = Me.TChart1.Series(it).Clicked(ptPos)
                        If bMultiSeriesChecked >= 0 Then

                            Dim pApLine As ApChartSeries
                            pApLine = GetApChartSeries(it)

                            If pApLine Is Nothing Then
                                Me.sMsg = "Water level=" + Format(TChart1.Series(it).Item(bMultiSeriesChecked).Y, "0.00")
                            Else
                                Dim lApFlowItems As List(Of ApFlowItem) = pApLine.lApFlowItems
                                ' The index is checked against the list so that a point without a
                                ' matching flow item shows only its water level.
                                If bMultiSeriesChecked < lApFlowItems.Count Then
                                    Dim pApFlowItem = lApFlowItems(bMultiSeriesChecked)
                                    Me.sMsg = "Z=" + Format(TChart1.Series(it).Item(bMultiSeriesChecked).Y, "0.00") + ", Q=" + Format(pApFlowItem.QValue, "0.0") +
                                        ", ReturnPeriod=" + Str(pApFlowItem.ReturnYear).Trim() + " yrs" + ", River.HydroID=" + CStr(pApFlowItem.HydroID)

                                Else
                                    Me.sMsg = "Water Level=" + Format(TChart1.Series(it).Item(bMultiSeriesChecked).Y, "0.000")
                                End If
                            End If
                            pApProgMgr.SetMsg(Me.sMsg)
                            Return
                        End If
                    Catch ex As Exception
                        pApProgMgr.SetMsg(Me.sMsg)
                    End Try
                Next


                ' The prompt appears only when the click hits the marker series and neither the
                ' vertex nor the line series.
                If n < 0 And i < 0 And bDef >= 0 Then
                    If MsgBox("Remove the selected points ?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Me.Points2.Clear()
                        pApProgMgr.pUtils.RemoveElementsByName(pMap, "mvpnt")
                        pActiveView.Refresh()
                    End If
                End If


                If n >= 0 Or i >= 0 Then
                    Me.Points2.Clear()
                    ' For a vertex, the local slope uses its two neighbours, or the vertex itself
                    ' and its one neighbour at either end. For neighbours at (10,50) and (30,49),
                    ' ddslp = (50 - 49) / (30 - 10) = 0.05, positive when the profile falls with
                    ' distance.
                    If n >= 0 Then
                        pPoint = cPoints.Point(n)
                        pPoint1 = m_cPointsZ.Point(n)
                        Me.Points2.Add(pPoint1.X, pPoint1.Y)
                        If n = 0 Then
                            pPoint2 = m_cPointsZ.Point(n)
                            pPoint3 = m_cPointsZ.Point(n + 1)
                        Else
                            If n = cPoints.PointCount - 1 Then
                                pPoint2 = m_cPointsZ.Point(n - 1)
                                pPoint3 = m_cPointsZ.Point(n)
                            Else
                                pPoint2 = m_cPointsZ.Point(n - 1)
                                pPoint3 = m_cPointsZ.Point(n + 1)
                            End If

                        End If
                    Else
                        ' Same segment interpolation as in the hover handler: i is the segment
                        ' start and ndt the fraction along it. The segment ends also give the
                        ' local slope below.
                        If i < Me.TChart1.Series(1).Count - 1 Then
                            nx = Me.TChart1.Series(1).XScreenToValue(e.X)
                            pPoint2 = m_cPointsZ.Point(i)
                            pPoint3 = m_cPointsZ.Point(i + 1)
                            If (pPoint3.X - pPoint2.X <> 0) Then
                                ndt = (nx - pPoint2.X) / (pPoint3.X - pPoint2.X)

                                pPoint1 = New PointClass
                                pPoint1.X = pPoint2.X + (pPoint3.X - pPoint2.X) * ndt
                                pPoint1.Y = pPoint2.Y + (pPoint3.Y - pPoint2.Y) * ndt

                                Dim pPointA As IPoint = cPoints.Point(i)
                                Dim pPointB As IPoint = cPoints.Point(i + 1)
                                pPoint = New PointClass
                                pPoint.X = pPointA.X + (pPointB.X - pPointA.X) * ndt
                                pPoint.Y = pPointA.Y + (pPointB.Y - pPointA.Y) * ndt

                                Me.Points2.Add(pPoint1.X, pPoint1.Y)

                            End If
                        End If
                    End If
                    If pPoint2 IsNot Nothing And pPoint3 IsNot Nothing Then
                        Dim sx As Double
                        sx = pPoint3.X - pPoint2.X
                        ' Only a positive X spacing gives a slope; otherwise ddslp keeps -9999 and
                        ' "Slope(p)" is left out of the message.
                        If sx > 0 Then
                            Dim sy As Double
                            sy = pPoint2.Y - pPoint3.Y
                            ddslp = sy / sx
                        End If
                    End If
                End If

                If pPoint IsNot Nothing Then
                    sMsg = "x=" & Format(pPoint.X, "0.0000") & ", y=" & Format(pPoint.Y, "0.0000")
                    pApProgMgr.pUtils.AddGraphicPoint(pPoint, pMap, 8, pMoveColor, 0, "mvpnt", True, 0, True)

                    sMsg = sMsg & " Distance=" & Format(pPoint1.X, "0.00") & " Elevation=" & Format(pPoint1.Y, "0.00")

                    sMsg = sMsg + " Slope=" + Format(dSlp, "0.000") + IIf(ddslp = -9999, "", ", Slope(p)=" & Format(ddslp, Format("0.000", "")))

                    ' For a vertex click ndt keeps its default 0, so r shows the fraction along a
                    ' segment only for line clicks.
                    sMsg = sMsg + " ( n=" & m_cPointsZ.PointCount & ", r=" + Format(ndt, "0.000") + ")"

                    pApProgMgr.SetMsg(sMsg)
                    ' Right-click with Shift held exports every vertex. X and Y come from cPoints,
                    ' and Z from m_cPointsZ at the same index. Length is the running straight-line
                    ' distance between map vertices, so (0,0) then (3,4) gives 0 then 5.
                    If e.Button = Windows.Forms.MouseButtons.Right Then
                        If pMap IsNot Nothing Then
                            Dim kb = New Microsoft.VisualBasic.Devices.Keyboard
                            If kb.ShiftKeyDown Then
                                Dim bWriteOK As Boolean = True
                                Dim fd As SaveFileDialog = New SaveFileDialog
                                fd.Title = "Select a file to save the profile (X,Y,Z and Length measured from starting point of the line)."
                                fd.Filter = "(*.txt) |*.txt|(*.*) |*.*"
                                If fd.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                                    Dim fileName As String = fd.FileName
                                    Dim check1 = IO.File.Exists(fileName)

                                    Dim fs As FileStream = Nothing
                                    Dim sr As StreamWriter = Nothing
                                    Dim sHeader As String
                                    Try

                                        ' FileMode.Create truncates an existing file of the same
                                        ' name.
                                        fs = New FileStream(fileName, FileMode.Create)
                                        ' Create a StreamWriter from FileStream  
                                        sr = New StreamWriter(fs)

                                        n = 0
                                        Dim nLength As Double = 0
                                        Dim ptO As IPoint = Nothing
                                        Dim ptE As IPoint = Nothing
                                        ' Add some text to file  
                                        sHeader = "X" & ", " & "Y" & ", " & "Z" & ", " & "Length"
                                        sr.WriteLine(sHeader)
                                        For n = 0 To cPoints.PointCount - 1
                                            ' A failing row is skipped without a message and the
                                            ' export continues with the next vertex.
                                            Try

                                                ptE = cPoints.Point(n)

                                                pPoint1 = m_cPointsZ.Point(n)
                                                If n = 0 Then
                                                    nLength = 0
                                                Else
                                                    nLength = nLength + (((ptE.X - ptO.X) * (ptE.X - ptO.X)) + ((ptE.Y - ptO.Y) * (ptE.Y - ptO.Y))) ^ 0.5
                                                End If

                                                sHeader = ptE.X & ", " & ptE.Y & ", " & pPoint1.Z & ", " & nLength
                                                sr.WriteLine(sHeader)
                                                ptO = ptE

                                            Catch ex As Exception

                                            End Try
                                        Next


                                        bWriteOK = True

                                    Catch ex As Exception
                                        ' When the writer exists, the error text is written into
                                        ' the file itself; otherwise it goes to the status line.
                                        If sr IsNot Nothing Then
                                            sr.WriteLine(ex.ToString())
                                        Else
                                            pApProgMgr.SetMsg(ex.ToString())
                                        End If
                                        bWriteOK = False
                                    Finally
                                        If sr IsNot Nothing Then
                                            sr.Close()
                                        End If

                                        If fs IsNot Nothing Then
                                            fs.Close()
                                        End If
                                        sr = Nothing
                                        fs = Nothing
                                        GC.Collect()
                                    End Try
                                    If bWriteOK = True Then
                                        sHeader = "Would you like to open the file ? " & vbNewLine & "Profile = " & fileName
                                        n = ApConfigBasic.ShowMsg(sHeader, MsgBoxStyle.YesNo, "Export a line profile.", False, -1)
                                        If n = MsgBoxResult.Yes Then
                                            sHeader = "notepad """ & fileName & """"
                                            ' The exported file is opened in Notepad, with the
                                            ' path quoted so spaces survive the command line.
                                            Shell(sHeader, AppWinStyle.NormalFocus)
                                        End If
                                    End If
                                End If
                            End If
                        End If


                    End If
                End If
            Catch ex As Exception
                pApProgMgr.SetMsg("Chart_MouseDown: " + ex.ToString())
                bEditorStarted = False
            Finally
                If pWorkspc IsNot Nothing Then
                    ApConfig.stopEditor(pWorkspc, bEditorStarted, Me.sMsg)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Area of the cached profile polygon with one vertex removed. The polygon is cloned so the
    ''' cache stays whole for the next hover. The remaining points are copied into a new polygon
    ''' before its area is read. Any failure, such as a negative or too large index, returns 0.
    ''' </summary>
    Private Function GetAreaWOPoint(pPolygon As IPolygon, iIndex As Integer) As Double
        Try
            Dim pNewpolygon As IPolygon = CType(pPolygon, IClone).Clone
            Dim pPointColl As IPointCollection = pNewpolygon
            pPointColl.RemovePoints(iIndex, 1)

            Dim pNewPolygon2 As IPolygon = New PolygonClass
            Dim pPointColl2 As IPointCollection = pNewPolygon2
            pPointColl2.AddPointCollection(pPointColl)

            GetAreaWOPoint = CType(pNewPolygon2, IArea).Area

        Catch ex As Exception
            GetAreaWOPoint = 0

        End Try

    End Function

    ''' <summary>
    ''' Closes the profile into a polygon by repeating its first point and returns its area. As a
    ''' side effect it stores the polygon in pAreaPolygon, which TChart1_MouseMove caches and
    ''' GetAreaWOPoint clones. Callers take Math.Abs of the result; -99999 comes back on failure.
    ''' </summary>
    Private Function GetLineAreaTotal(cPointsCollection As IPointCollection) As Double
        Dim pPoint As IPoint
        Dim pLine As IPolyline
        Dim i As Integer
        Dim ned As Integer
        Dim dy As Double
        Try
            ned = cPointsCollection.PointCount
            dy = 0
            pAreaPolygon = New PolygonClass
            Dim pPointColPoly As IPointCollection = pAreaPolygon
            pPointColPoly.AddPointCollection(cPointsCollection)

            pPoint = cPointsCollection.Point(0)

            pPointColPoly.AddPoint(pPoint)

            GetLineAreaTotal = CType(pAreaPolygon, IArea).Area

        Catch ex As Exception
            GetLineAreaTotal = -99999

        End Try

    End Function

    Private Function GetLineArea(cPointCollection As IPointCollection, Optional ByVal dYMax As Double = System.Double.MinValue) As Double
        Dim pPoint As IPoint
        Dim pLine As IPolyline
        Dim pPointColl As IPointCollection
        Dim pPolygon As IPolygon
        Dim ned As Integer
        Dim n As Integer
        Dim pPLColl As IPointCollection
        Dim i As Integer
        Try
            ned = cPointCollection.PointCount
            ' When dYMax is left at its Double.MinValue default, it is replaced by the largest Y
            ' among the points.
            If dYMax = System.Double.MinValue Then
                For i = 0 To ned - 1
                    pPoint = cPointCollection.Point(i)
                    If dYMax < pPoint.Y Then
                        dYMax = pPoint.Y
                    End If
                Next i
            End If

        Catch ex As Exception
            Return GetLineArea


        End Try

    End Function

    ''' <summary>
    ''' Area between the profile and the horizontal level dYMax, from the first vertex up to vertex
    ''' index or up to pPointX. dYMax is ByRef, so a caller passing the default gets the computed
    ''' highest Y back.
    ''' </summary>
    Private Function GetlineAreaAtPoint(ByVal cPointCollection As IPointCollection, index As Integer, Optional pPointX As IPoint = Nothing, Optional ByRef dYMax As Double = System.Double.MinValue) As Double
        'get area at selected point of a line.
        Dim pPoint As IPoint
        Dim pLine As IPolyline
        Dim pPointColl As IPointCollection
        Dim pPolygon As IPolygon
        Dim ned As Integer
        Dim n As Integer
        Dim pPLColl As IPointCollection
        Dim i As Integer
        Try
            ned = cPointCollection.PointCount
            If dYMax = System.Double.MinValue Then

                For i = 0 To ned - 1
                    pPoint = cPointCollection.Point(i)
                    If dYMax < pPoint.Y Then
                        dYMax = pPoint.Y
                    End If
                Next i
            End If
            ' An index past the end is clamped to the last vertex.
            If index >= ned Then
                index = ned - 1
            End If

            pPolygon = New PolygonClass
            pPointColl = pPolygon
            pPLColl = New PolylineClass
            Dim pPoint3 As IPoint
            ' pPoint3 is the corner (X0, dYMax) that starts and closes the outline.
            pPoint = cPointCollection.Point(0)
            pPoint3 = cPointCollection.Point(0)
            pPoint3 = New PointClass
            pPoint3.X = pPoint.X
            pPoint3.Y = dYMax
            pPLColl.AddPoint(pPoint3)
            ' Outline: (X0, dYMax), vertices 0..index, (X_index, dYMax), back to the corner. For
            ' vertices (0,10), (10,8) and (20,6) with dYMax 10 and index 2, the depths below 10
            ' are 0, 2 and 4, so the area is 10 + 30 = 40.
            If pPointX Is Nothing Then
                For n = 0 To index Step 1
                    pPoint = cPointCollection.Point(n)
                    pPLColl.AddPoint(pPoint)
                Next n
                pPoint = cPointCollection.Point(index)

                Dim pPoint1 As IPoint
                pPoint1 = New PointClass
                pPoint1.X = pPoint.X
                pPoint1.Y = dYMax

                pPLColl.AddPoint(pPoint1)
                pPLColl.AddPoint(pPoint3)
            Else
                pLine = cPointCollection
                Dim pPoint2 As IPoint
                pPoint2 = New PointClass
                Dim dDis As Double
                Dim bNewPart As Boolean
                Dim dDis2 As Double
                Dim dDis3 As Double
                ' dDis2 is the distance along the line to the point nearest pPointX. Each vertex
                ' is then measured the same way, and vertices are taken while they lie before that
                ' distance, so the outline stops at pPointX.
                pLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointX, False, pPoint2, dDis2, dDis, bNewPart)

                For i = 0 To ned - 1 Step 1
                    pPoint2 = New PointClass
                    pPoint = cPointCollection.Point(i)
                    pLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint, False, pPoint2, dDis3, dDis, bNewPart)
                    If dDis3 < dDis2 Then
                        pPLColl.AddPoint(pPoint)
                    Else
                        Exit For
                    End If
                Next i
                pPLColl.AddPoint(pPointX)

                Dim pPoint1 As IPoint
                pPoint1 = New PointClass
                pPoint1.X = pPointX.X
                ' This branch closes at the dMaxZ field from the last setPoints call, not at the
                ' dYMax parameter.
                pPoint1.Y = dMaxZ
                pPLColl.AddPoint(pPoint1)
                pPLColl.AddPoint(pPoint3)
            End If

            ' The outline is copied into the polygon in reverse order.
            ned = pPLColl.PointCount - 1
            For n = ned To 0 Step -1
                pPointColl.AddPoint(pPLColl.Point(n))
            Next n
            GetlineAreaAtPoint = CType(pPolygon, IArea).Area

        Catch ex As Exception
            Return GetlineAreaAtPoint


        End Try

    End Function
    ''' <summary>
    ''' Each time the form is shown, the palette is reset to the 35-colour list, replacing the one
    ''' built in the constructor.
    ''' </summary>
    Private Sub frmProfileWin_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.m_lKnowColors = New List(Of System.Drawing.Color)
        m_lKnowColors.Add(Color.Red)
        m_lKnowColors.Add(Color.Blue)
        m_lKnowColors.Add(Color.Green)
        m_lKnowColors.Add(Color.Black)
        m_lKnowColors.Add(Color.BlueViolet)
        m_lKnowColors.Add(Color.Brown)
        m_lKnowColors.Add(Color.Crimson)
        m_lKnowColors.Add(Color.DarkGoldenrod)
        m_lKnowColors.Add(Color.DarkGreen)
        m_lKnowColors.Add(Color.DarkKhaki)
        m_lKnowColors.Add(Color.DeepPink)
        m_lKnowColors.Add(Color.DarkViolet)
        m_lKnowColors.Add(Color.Firebrick)
        m_lKnowColors.Add(Color.DarkOrange)
        m_lKnowColors.Add(Color.ForestGreen)
        m_lKnowColors.Add(Color.DarkRed)
        m_lKnowColors.Add(Color.Purple)
        m_lKnowColors.Add(Color.Pink)
        m_lKnowColors.Add(Color.Plum)
        m_lKnowColors.Add(Color.Salmon)
        m_lKnowColors.Add(Color.RosyBrown)
        m_lKnowColors.Add(Color.Sienna)
        m_lKnowColors.Add(Color.Tomato)
        m_lKnowColors.Add(Color.Violet)
        m_lKnowColors.Add(Color.Teal)
        m_lKnowColors.Add(Color.SeaGreen)
        m_lKnowColors.Add(Color.SandyBrown)
        m_lKnowColors.Add(Color.MediumBlue)
        m_lKnowColors.Add(Color.MediumOrchid)
        m_lKnowColors.Add(Color.MediumPurple)
        m_lKnowColors.Add(Color.MediumSpringGreen)
        m_lKnowColors.Add(Color.MediumVioletRed)
        m_lKnowColors.Add(Color.Teal)
        m_lKnowColors.Add(Color.MidnightBlue)
        m_lKnowColors.Add(Color.OrangeRed)
    End Sub

    Private Sub TChart2_Click(sender As Object, e As EventArgs) Handles TChart2.Click

    End Sub

    Private Sub exitToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Saves the whole form as a PNG named "HH" plus a date-time string, in a "Charts" folder under
    ''' the path that GetMxdPath returns, and returns the full file name.
    ''' </summary>
    Private Function SaveImage() As String
        Dim sFileName As String = "HH"   ' river profile(HH)
        Dim sFolder As String = "Charts"
        Dim b = ApConfigWork.apProgMgr.pUtils.pUtilsSup
        Dim bYMD As Boolean = False
        Dim iYear As Short = 0
        Dim iMonth As Short = 0
        Dim iDay As Short
        Dim iHour As Short
        Dim iMin As Short
        Dim iSecond As Short

        sFileName = b.getDateTimeAsString(bYMD, iYear, iMonth, iDay, iHour, iMin, iSecond)
        sFileName = "HH" & sFileName & ".png"
        Dim bExisted As Boolean
        sFolder = System.IO.Path.Combine(ApConfigWork.pApProgMgr.pUtils.GetMxdPath(ApConfigWork.pApProgMgr.pApp), sFolder)
        ' File.Exists returns False for a directory path, so MakeSureDirectoryExist is called on
        ' every save.
        If System.IO.File.Exists(sFolder) = False Then
            pApProgMgr.pUtils.MakeSureDirectoryExist(sFolder, bExisted)
        End If
        sFileName = System.IO.Path.Combine(sFolder, sFileName)

        Me.CreateGraphics().Dispose()

        ' Define the bitmap size as same the size of  
        ' the control 

        Dim myBitmap As System.Drawing.Bitmap = New System.Drawing.Bitmap(Width, Height)

        ' Draw the bitmap of the control on  
        ' the create bitmap 
        Me.DrawToBitmap(myBitmap, New System.Drawing.Rectangle(0, 0, Width, Height))
        b = ApConfigWork.pApProgMgr.pUtils.pUtilsSup
        b.getDateTimeAsString(False, 0, 0, 0, 0, 0, 0)
        myBitmap.Save(sFileName, System.Drawing.Imaging.ImageFormat.Png)
        myBitmap.Dispose()

        Return sFileName

    End Function


    ''' <summary>
    ''' Rebuilds TChart2 from the stored series. Entry 0 ("All") adds the line and points for every
    ''' return period; any other entry adds only that one. m_dSeriesIndex2ReturnYear maps each new
    ''' TChart2 position to its return period. With periods 10 and 25 under "All", positions 0 and 1
    ''' map to 10, and 2 and 3 to 25.
    ''' </summary>
    Private Sub cboReturnYear_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboReturnYear.SelectedIndexChanged
        m_lSeriesToCheck2 = New List(Of Integer)
        m_dSeriesIndex2ReturnYear = New Dictionary(Of Integer, Integer)
        Dim pPoint As Points
        Dim pLine As Steema.TeeChart.Styles.Line
        Me.TChart2.Series.Clear()
        If (cboReturnYear.SelectedIndex = 0) Then
            For Each kI As Integer In m_dSeriesPoint.Keys
                pLine = m_dSeriesLine(kI)
                pPoint = m_dSeriesPoint(kI)
                Me.TChart2.Series.Add(pLine)
                m_dSeriesIndex2ReturnYear.Add(Me.TChart2.Series.Count - 1, kI)
                m_lSeriesToCheck2.Add(Me.TChart2.Series.Count - 1)
                Me.TChart2.Series.Add(pPoint)
                m_dSeriesIndex2ReturnYear.Add(Me.TChart2.Series.Count - 1, kI)
                m_lSeriesToCheck2.Add(Me.TChart2.Series.Count - 1)
            Next
        Else
            ' Combo items after "All" are the return-period keys added in setPoints, so CInt turns
            ' the selection back into a dictionary key.
            Dim kI As Integer = CInt(cboReturnYear.Items(cboReturnYear.SelectedIndex))
            pLine = m_dSeriesLine(kI)
            pPoint = m_dSeriesPoint(kI)
            Me.TChart2.Series.Add(pLine)
            m_dSeriesIndex2ReturnYear.Add(Me.TChart2.Series.Count - 1, kI)
            m_lSeriesToCheck2.Add(Me.TChart2.Series.Count - 1)
            Me.TChart2.Series.Add(pPoint)
            m_dSeriesIndex2ReturnYear.Add(Me.TChart2.Series.Count - 1, kI)
            m_lSeriesToCheck2.Add(Me.TChart2.Series.Count - 1)
        End If
        Me.TChart2.Refresh()

    End Sub
    ''' <summary>
    ''' TChart2 series position to return period, used by TChart2_MouseUp to find the ApChartSeries
    ''' record.
    ''' </summary>
    Public m_dSeriesIndex2ReturnYear As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Walks the profile vertices and calls CallingVariations.AutoBeep for each one. The first
    ''' argument is Y * Y / 500, so Y = 100 gives 20. The second is a random value from 0 up to 500,
    ''' because Rnd with a positive argument returns the next number in [0, 1).
    ''' </summary>
    Private Sub VoiceProfile()
        Dim x As Double, y As Double
        Dim i As Integer
        Dim pPoint As IPoint
        For i = 0 To m_cPointsZ.PointCount - 1
            pPoint = m_cPointsZ.Point(i)
            x = Rnd(m_cPointsZ.PointCount - 1) * 500
            y = pPoint.Y / 500
            CallingVariations.AutoBeep(CInt(pPoint.Y * y), CInt(x))
        Next
    End Sub

    Private Sub ReadingProfileToolStripMenuItem_Click(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Right-click with Ctrl plays the profile, and right-click with Shift toggles the lower panel;
    ''' right-click without either does nothing. Any other button saves the chart image and offers
    ''' to open it with the program Windows associates with PNG files.
    ''' </summary>
    Private Sub btnSaveImage_MouseUp(sender As Object, e As MouseEventArgs) Handles btnSaveImage.MouseUp
        Dim kb = New Microsoft.VisualBasic.Devices.Keyboard
        If e.Button = Windows.Forms.MouseButtons.Right Then

            If kb.CtrlKeyDown Then
                VoiceProfile()
                Return
            End If

            If kb.ShiftKeyDown Then
                SplitContainer1.Panel2Collapsed = Not SplitContainer1.Panel2Collapsed
                Return
            End If

        Else

            Dim sImage As String = SaveImage()
            If sImage = "" Then
                Return
            End If

            Dim iRslt As Integer = ApConfigBasic.ShowMsg("Would you like to open the file ? " + vbNewLine +
                         "FileName = " + sImage, MsgBoxStyle.YesNo, "Show Image File.", False, -1)
            If iRslt = MsgBoxResult.Yes Then
                System.Diagnostics.Process.Start(sImage)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Z-only variant of setPoints: it collapses the discharge panel and handles no flow items,
    ''' otherwise following the same replace and add rules. Added profiles are FastLine series
    ''' coloured by series count, and fall back to blue when the palette has no entry at that index
    ''' or does not exist.
    ''' </summary>
    Public Sub setPointsFH(cPointsZIn As IPointCollection, cPointsIn As IPointCollection, Optional bAdd As Boolean = False)
        pAreaPolygon = Nothing
        Dim i As Integer, n As Integer, t As Integer
        Dim pS1 As Series
        Dim pS2 As FastLine
        Dim pPOint As IPoint
        Dim pP2 As ESRI.ArcGIS.Geometry.Point
        Dim ndisX As Double
        Dim nDisY As Double
        Dim pCln As IClone
        Try
            Me.Text = "River Z Profile"
            Me.SplitContainer1.Panel2Collapsed = True
            If Me.Points2 IsNot Nothing Then
                Me.Points2.Clear()
                pApProgMgr.pUtils.RemoveElementsByName(pMap, "mvpnt")
                pActiveView.Refresh()
            End If
            If bAdd = False Then

                Me.dMaxZ = System.Double.MinValue
                Me.dMaxS = System.Double.MinValue

                Me.ddslp = -9999

                n = Me.TChart1.Series.Count

                ' Keeps series 0 to 2 and removes the rest from the end, as in setPoints.
                If n > 2 Then
                    For i = n - 1 To 3 Step -1
                        Me.TChart1.Series.RemoveAt(i)
                    Next
                End If

                cPoints = cPointsIn
                m_cPointsZ = cPointsZIn

                pS1 = Me.Points1
                pS2 = Me.FastLine1

                pS1.Clear()
                pS2.Clear()

                n = m_cPointsZ.PointCount
                Me.dSlp = 0
                t = 0
                ' Mean slope from vertex 0 to each later vertex, computed from Z as in setPoints.
                For i = 0 To n - 1
                    pPOint = m_cPointsZ.Point(i)
                    pCln = pPOint
                    If i = 0 Then
                        pP2 = pCln.Clone
                    Else
                        ndisX = pPOint.X - pP2.X
                        nDisY = pP2.Z - pPOint.Z
                        If ndisX <> 0 Then
                            dSlp = dSlp + (nDisY / ndisX)
                            t = t + 1
                        End If
                    End If
                    pS1.Add(pPOint.X, pPOint.Y)
                    pS2.Add(pPOint.X, pPOint.Y)
                    If dMaxZ < pPOint.Y Then
                        dMaxZ = pPOint.Y
                    End If

                    If dMaxS < pPOint.X Then
                        dMaxS = pPOint.X
                    End If
                Next i

                Me.pPointStart = m_cPointsZ.Point(0)
                Me.pPointEnd = m_cPointsZ.Point(n - 1)

                If t > 0 Then
                    Me.dSlp = Me.dSlp / t
                End If

                If Me.TChart1.Axes.Bottom.Title.Text = "Distance" Then
                    Try
                        m_sUnitName = ApConfigProfilorAH.GetMapUnitsName(pMap.MapUnits, False)
                        If m_sUnitName <> "" Then
                            Me.TChart1.Axes.Bottom.Title.Text = "Distance (" & m_sUnitName & ")"
                            Me.TChart1.Axes.Left.Title.Text = "Elevation (" & m_sUnitName & ")"
                            Me.TChart1.Axes.Bottom.Visible = True
                            Me.TChart1.Axes.Left.Visible = True
                        End If
                    Catch ex As Exception
                    End Try
                End If

            Else
                n = cPointsZIn.PointCount
                Me.dMaxZ = System.Double.MinValue
                Me.ddslp = -9999
                Dim nColor As System.Drawing.Color
                ' An index past the palette's end, or a missing palette, throws here and the
                ' fallback colour is used.
                Try
                    nColor = m_lKnowColors(Me.TChart1.Series.Count)
                Catch ex As Exception
                    nColor = System.Drawing.Color.Blue
                End Try

                pS2 = New FastLine
                pS2.Color = nColor

                pS2.LinePen.Width = 2
                t = 0
                For i = 0 To n - 1
                    pPOint = cPointsZIn.Point(i)
                    pCln = pPOint
                    If i = 0 Then
                        pP2 = pCln.Clone
                    Else
                        ndisX = pPOint.X - pP2.X
                        nDisY = pP2.Z - pPOint.Z
                        If ndisX <> 0 Then
                            Me.dSlp = dSlp + (nDisY / ndisX)
                            t = t + 1
                        End If
                    End If
                    pS2.Add(pPOint.X, pPOint.Y)
                    If dMaxZ < pPOint.Y Then
                        dMaxZ = pPOint.Y
                    End If

                    If dMaxS < pPOint.X Then
                        dMaxS = pPOint.X
                    End If
                Next i

                Me.TChart1.Series.Add(pS2)
            End If
            Me.TChart1.Refresh()

        Catch ex As Exception
            ApConfig.Write2Log(Me.GetType.ToString() & ", " & ex.ToString(), False, -1, True, "", Nothing)
        End Try

    End Sub

    Private Sub TChart2_MouseClick(sender As Object, e As MouseEventArgs) Handles TChart2.MouseClick

    End Sub

    Private Sub TChart1_Click(sender As Object, e As EventArgs) Handles TChart1.Click

    End Sub

    Private Sub btnSaveImage_Click(sender As Object, e As EventArgs) Handles btnSaveImage.Click

    End Sub

    ''' <summary>
    ''' Shows a cross cursor while the pointer is over any series now on TChart2; errors while
    ''' testing one series are reported and the loop continues.
    ''' </summary>
    Private Sub TChart2_MouseMove(sender As Object, e As MouseEventArgs) Handles TChart2.MouseMove
        Dim ptPos As System.Drawing.Point
        Dim iSeriesIndex As Integer = -1
        If pApProgMgr IsNot Nothing Then
            Try

                ptPos = New System.Drawing.Point(e.X, e.Y)
                iSeriesIndex = -1
                For Each iI As Integer In m_lSeriesToCheck2
                    Try
                        iSeriesIndex = Me.TChart2.Series(iI).Clicked(ptPos)
                        If iSeriesIndex >= 0 Then
                            Exit For
                        End If
                    Catch ex As Exception
                        pApProgMgr.SetMsg(sMsg)
                    End Try
                Next
                ' Manage the Cursor Shape
                If iSeriesIndex >= 0 Then
                    Me.Cursor = Cursors.Cross
                Else
                    Me.Cursor = Cursors.Default
                End If

            Catch ex As Exception
                pApProgMgr.SetMsg("Chart_MouseMove: " + ex.ToString())
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reports the flow item under a click on TChart2. The series position is mapped to its return
    ''' period, then to the stored record, then to the flow item at the clicked index. Line and
    ''' points of one period hold one point per sorted flow item, so the index fits either series.
    ''' When the index is out of range, sMsg keeps its previous text and that text is shown.
    ''' </summary>
    Private Sub TChart2_MouseUp(sender As Object, e As MouseEventArgs) Handles TChart2.MouseUp

        Dim ptPos As System.Drawing.Point
        Dim iSeriesIndex As Integer = -1
        If pApProgMgr IsNot Nothing Then
            Try

                ptPos = New System.Drawing.Point(e.X, e.Y)
                For Each iI As Integer In m_lSeriesToCheck2
                    Try
                        iSeriesIndex = Me.TChart2.Series(iI).Clicked(ptPos)
                        If iSeriesIndex >= 0 Then
                            Dim cR As Integer = Me.m_dSeriesIndex2ReturnYear(iI)
                            Dim pApLine As ApChartSeries = m_dApChartSeries(cR)
                            If pApLine IsNot Nothing Then
                                Dim lApFlowItems As List(Of ApFlowItem) = pApLine.lApFlowItems
                                If iSeriesIndex < lApFlowItems.Count Then
                                    Dim pApFlowItem = lApFlowItems(iSeriesIndex)
                                    sMsg = "Q=" + Format(pApFlowItem.QValue, "0.0") +
                                        ", ReturnPeriod=" + Str(pApFlowItem.ReturnYear).Trim() + " yrs, River.HydroID=" + CStr(pApFlowItem.HydroID)
                                End If
                            End If
                            pApProgMgr.SetMsg(sMsg)
                            Return
                        End If
                    Catch ex As Exception
                        pApProgMgr.SetMsg(sMsg)
                    End Try
                Next

            Catch ex As Exception
                pApProgMgr.SetMsg("Chart_MouseDown: " + ex.ToString())
            End Try
        End If
    End Sub
End Class
