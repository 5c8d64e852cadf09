' Shows a line's elevation profile in a chart and links each chart vertex back to its location on
' the map. setPoints loads two collections with the same indices: cPointsZ supplies the plotted
' distance/elevation values, and cPoints holds the matching map X/Y. setPoints also computes the
' averaged slope. The mouse handlers find the hovered or clicked vertex, or interpolate along the
' clicked segment, and report coordinates and slopes through the program manager's status message.
' A right click either exports the profile to a text file (Shift held) or splits the river feature
' class at that spot inside an edit session. init must run first, because both mouse handlers do
' nothing while pApProgMgr is Nothing.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports ESRI.PRIREFEN.ApFramework.ApProgworkMgr

Imports ESRI.PRIREFEN.ApFramework.ApFields
Imports ESRI.PRIREFEN.ApFramework.ApFeatureClass

Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic.MsgBoxStylee
Imports ESRI.PRIREFEN.ApFramework.ApMapProgwork
Imports ESRI.PRIREFEN.ApFramework.ApGenEarth

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcCatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog

Imports ESRI.PRIREFEN.ApFramework.ApUnits
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork

Imports ESRI.PRIREFEN.ApHydro.ApHydro
Imports ESRI.PRIREFEN.ApFramework

Public Class frmProfileWin
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set by init; the mouse handlers exit early while this is Nothing, and it supplies the map,
    ''' the utilities and the status message.
    ''' </summary>
    Private pApProgMgr As ApProgworkMgr
    Private pApp As IApplication
    Private pMap As IMap
    Private pActiveView As IActiveView
    Private pUtils As ApUtilsGen
    ''' <summary>
    ''' Map X/Y of each profile vertex, index-aligned with cPointsZ so a chart index can be turned
    ''' into a map location.
    ''' </summary>
    Private cPoints As IPointCollection
    ''' <summary>
    ''' Profile vertices: X is plotted as distance and Y as elevation; Z is used for the averaged
    ''' slope and the export.
    ''' </summary>
    Private cPointsZ As IPointCollection
    ''' <summary>
    ''' True while Shift is held on the chart; it turns mouse moves into marker updates on the map
    ''' and chart.
    ''' </summary>
    Private bShiftKeyDown As Boolean = False
    Private pMoveColor As IRgbColor
    Private pSplitColor As IRgbColor
    Private m_hmsConfig As HMSConfig
    Private sMsg As String
    Private m_apLayers As ApLayers
    Private nSearch As Double
    Private pRivFC As IFeatureClass
    Private nTickCnt As Long
    ''' <summary>
    ''' Averaged slope from setPoints, shown as "Slope=" in the mouse-up message.
    ''' </summary>
    Private dSlp As Double
    ''' <summary>
    ''' Local slope at the last clicked vertex or segment; -9999 means none was computed, and the
    ''' message then leaves out "Slope(p)".
    ''' </summary>
    Private ddslp As Double
    ''' <summary>
    ''' First and last profile vertices, used by the mouse move for the r/rz ratios along the whole
    ''' profile.
    ''' </summary>
    Private pPointStart As IPoint
    Private pPointEnd As IPoint

    ''' <summary>
    ''' Set by the caller; while False, a right click without Shift only lists the unset layers
    ''' instead of splitting.
    ''' </summary>
    Public bAllLayersOK As Boolean = False
    ''' <summary>
    ''' Fills the chart with sample data right after the designer controls exist, so the form shows
    ''' a curve before setPoints is called.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化

        loadSampleData()

    End Sub
    Private Sub frmProfileWin_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        pApp = Nothing
    End Sub
    Private Sub frmProfileWin_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' The constructor has normally already filled Points1 through loadSampleData, so the load
        ' event usually exits here and does not add the sample points a second time.
        If Me.Points1.Count > 0 Then Exit Sub

        Dim pPnt As IPoint
        Dim pMypoints1, pMypoints2 As Steema.TeeChart.Styles.Series
        Dim X, Y As Double
        Dim n As Long
        Try
            '
            'Load some sample data...
            '
            pMypoints1 = Me.Points1
            pMypoints2 = Me.FastLine1
            '
            Points2.Clear()

            ' Fresh collections replace whatever was there; the same point is added to both, so
            ' map and profile indices line up.
            cPoints = New PolylineClass
            cPointsZ = New PolylineClass
            For n = 1 To 30
                X = n
                ' Gently falling sample curve: n=4 gives 20 - 0.002*2 = 19.996.
                Y = 20 - 0.002 * n ^ 0.5
                pMypoints1.Add(X, Y)
                pMypoints2.Add(X, Y)
                pPnt = New PointClass
                pPnt.X = X
                pPnt.Y = Y
                cPoints.AddPoint(pPnt)
                cPointsZ.AddPoint(pPnt)
            Next n

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same sample fill as the load handler: 30 points with X = 1..30 go to both series and to both
    ''' point collections. Errors are swallowed.
    ''' </summary>
    Private Sub loadSampleData()
        Dim pPnt As IPoint
        Dim pMypoints1, pMypoints2 As Steema.TeeChart.Styles.Series
        Dim X, Y As Double
        Dim n As Long
        Try
            '
            'Load some sample data...
            '
            pMypoints1 = Me.Points1
            pMypoints2 = Me.FastLine1
            '
            Points2.Clear()

            cPoints = New PolylineClass
            cPointsZ = New PolylineClass
            For n = 1 To 30
                X = n
                Y = 20 - 0.002 * n ^ 0.5
                pMypoints1.Add(X, Y)
                pMypoints2.Add(X, Y)
                pPnt = New PointClass
                pPnt.X = X
                pPnt.Y = Y
                cPoints.AddPoint(pPnt)
                cPointsZ.AddPoint(pPnt)
            Next n

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Stores the manager and the search distance and caches the map, the application and the
    ''' marker colours; call it before the chart is used. The map object also serves as the active
    ''' view for refreshes.
    ''' </summary>
    Public Sub init(ByVal pApProgMgrIn As ApProgworkMgr, ByVal nSearchIn As Double)
        '
        '
        pApProgMgr = pApProgMgrIn
        nSearch = nSearchIn
        pApp = pApProgMgr.pApp
        pMap = pApProgMgr.pMap
        pActiveView = pMap
        ' Red is used for the hover/click marker ("mvpnt") and blue for the proposed split point
        ' ("sppnt").
        pMoveColor = pApProgMgr.pUtils.GetRGBColor(255, 10, 10)
        pSplitColor = pApProgMgr.pUtils.GetRGBColor(20, 10, 255)
        '
    End Sub
    ''' <summary>
    ''' Replaces the chart data with a real profile. Both collections are kept by reference, so
    ''' later clicks index into the caller's geometry. Each cPointsZ vertex is plotted as (X, Y) on
    ''' both series, and dSlp is set to the averaged slope. Any failure, including an empty
    ''' collection at Point(0), is logged rather than raised.
    ''' </summary>
    Public Sub setPoints(cPointsZIn As IPointCollection, cPointsIn As IPointCollection, cApLayers As ApLayers, pFCRiver As IFeatureClass)
        '
        Dim pPnt As IPoint
        Dim pMypoints1, pMypoints2 As Steema.TeeChart.Styles.Series
        Dim X, Y As Double
        Dim i, n, nSegments, nValidSegs As Integer
        Try
            '
            ddslp = -9999
            m_apLayers = cApLayers
            pRivFC = pFCRiver
            cPoints = cPointsIn
            cPointsZ = cPointsZIn
            pMypoints1 = Me.Points1
            pMypoints2 = Me.FastLine1
            pMypoints1.Clear()
            pMypoints2.Clear()
            nSegments = cPointsZ.PointCount
            Dim pPnt0 As ESRI.ArcGIS.Geometry.Point
            Dim dLen As Double
            Dim dZdiff As Double
            '
            'Compute averaged profile slope
            '
            dSlp = 0
            nValidSegs = 0
            ' pPnt0 is taken only at i = 0 and not moved forward, so every term is the slope from
            ' the first vertex to vertex i. Example: X 0,10,20 with Z 100,98,95 gives terms 2/10 =
            ' 0.2 and 5/20 = 0.25, so dSlp = 0.225. Vertices with the same X as the first are
            ' skipped and not counted.
            For i = 0 To nSegments - 1
                pPnt = cPointsZ.Point(i)
                Dim pClone As IClone = pPnt
                If i <> 0 Then
                    dLen = pPnt.X - pPnt0.X
                    dZdiff = pPnt0.Z - pPnt.Z
                    If dLen <> 0 Then
                        dSlp = dSlp + dZdiff / dLen
                        nValidSegs = nValidSegs + 1
                    End If
                Else
                    pPnt0 = pClone.Clone
                End If
                pMypoints1.Add(pPnt.X, pPnt.Y)
                pMypoints2.Add(pPnt.X, pPnt.Y)
            Next i
            ' With one vertex, start and end are the same point, which makes both totals in the
            ' mouse-move ratios zero.
            pPointStart = cPointsZ.Point(0)
            pPointEnd = cPointsZ.Point(nSegments - 1)
            If nValidSegs > 0 Then
                dSlp = dSlp / nValidSegs
            End If
            ' The unit suffix is added only while the title still has its designer default, so
            ' repeated calls do not append it again. Failure to read the map units leaves the
            ' titles unchanged.
            If Me.TChart1.Axes.Bottom.Title.Text = "Distance" Then
                'Default title in the designer - try to add unit names...
                Try
                    Dim sUnit As String = ApFunctions.GetMapUnitsName(pMap.MapUnits, False)
                    If sUnit <> "" Then
                        Me.TChart1.Axes.Bottom.Title.Text = "Distance (" & sUnit & ")"
                        Me.TChart1.Axes.Left.Title.Text = "Elevation (" & sUnit & ")"
                        Me.TChart1.Axes.Bottom.Visible = True
                        Me.TChart1.Axes.Left.Visible = True
                    End If
                Catch ex As Exception
                End Try

            End If
            Me.TChart1.Refresh()

        Catch ex As Exception
            ApConfig.Write2Log(Me.GetType.ToString & ", " & ex.ToString, False, -1, True, "")
        Finally
            '
        End Try
    End Sub
    ''' <summary>
    ''' Hover feedback. It finds the vertex or the line position under the cursor, builds a status
    ''' line with map coordinates, distance, elevation and ratios, and, while Shift is held, moves
    ''' the chart marker and the red map marker to that position.
    ''' </summary>
    Private Sub TChart1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TChart1.MouseMove
        If pApProgMgr Is Nothing Then
            Exit Sub
        End If
        Try
            Dim nClickedIndex0, nClickedIndex1, nClickedIndex2 As Integer
            Dim pClickedPnt, pClickedPntZ As IPoint
            Dim pPnt, pPnt1 As IPoint
            Dim dMap As Double
            Dim dslp As Double
            Dim sMsg0 As String
            '
            Dim dvalX As Double
            '
            dMap = 0
            '
            pClickedPnt = Nothing
            pClickedPntZ = Nothing
            '
            'Find which point we clicked on...
            '
            Dim ptScreen As New System.Drawing.Point(e.X, e.Y)
            ' A negative index means the series was not hit. Series 0 is indexed like the
            ' vertices, series 1 is the line, and series 2 holds the marked point.
            nClickedIndex0 = Me.TChart1.Series(0).Clicked(ptScreen)
            nClickedIndex1 = Me.TChart1.Series(1).Clicked(ptScreen)
            nClickedIndex2 = Me.TChart1.Series(2).Clicked(ptScreen)

            If (nClickedIndex0 >= 0) Or (nClickedIndex1 >= 0) Or (nClickedIndex2 >= 0) Then
                Me.Cursor = System.Windows.Forms.Cursors.Cross
            Else
                Me.Cursor = System.Windows.Forms.Cursors.Default
            End If
            ' Only the marker is under the cursor, so hint that clicking it removes it (handled in
            ' the mouse-up event).
            If nClickedIndex0 < 0 And nClickedIndex1 < 0 And (nClickedIndex2 >= 0) Then
                pApProgMgr.SetMsg("Click on the point to remove it. ")
            End If
            If (nClickedIndex0 >= 0) Or (nClickedIndex1 >= 0) Then
                If nClickedIndex0 >= 0 Then
                    'The point was clicked...
                    pClickedPnt = cPoints.Point(nClickedIndex0)
                    pClickedPntZ = cPointsZ.Point(nClickedIndex0)
                Else
                    'The line was clicked...
                    If nClickedIndex1 < Me.TChart1.Series(1).Count - 1 Then
                        dvalX = Me.TChart1.Series(1).XScreenToValue(e.X)
                        pPnt = cPointsZ.Point(nClickedIndex1)
                        pPnt1 = cPointsZ.Point(nClickedIndex1 + 1)
                        If (pPnt1.X - pPnt.X) <> 0 Then
                            ' dMap is the cursor's fraction along the segment, and the same
                            ' fraction is applied to the map segment. Example: a profile segment
                            ' from X 10 to 20 with Y 100 to 90 and the cursor at X 12.5 gives dMap
                            ' 0.25 and the point (12.5, 97.5). Map X from 500 to 540 then gives
                            ' 510.
                            dMap = (dvalX - pPnt.X) / (pPnt1.X - pPnt.X)
                            pClickedPntZ = New PointClass
                            pClickedPntZ.X = pPnt.X + (pPnt1.X - pPnt.X) * dMap
                            pClickedPntZ.Y = pPnt.Y + (pPnt1.Y - pPnt.Y) * dMap
                            '
                            pPnt = cPoints.Point(nClickedIndex1)
                            pPnt1 = cPoints.Point(nClickedIndex1 + 1)
                            pClickedPnt = New PointClass
                            pClickedPnt.X = pPnt.X + (pPnt1.X - pPnt.X) * dMap
                            pClickedPnt.Y = pPnt.Y + (pPnt1.Y - pPnt.Y) * dMap
                        End If
                    End If
                End If
            End If
            If Not (pClickedPnt Is Nothing) Then
                sMsg0 = "x=" & VB.Format(pClickedPnt.X, "0.0000") & ", y=" & VB.Format(pClickedPnt.Y, "0.0000")
                sMsg0 = sMsg0 & " Distance=" & VB.Format(pClickedPntZ.X, "0.00") & " Elevation=" & VB.Format(pClickedPntZ.Y, "0.00")
                '
                If bShiftKeyDown Then
                    'Move selected point
                    Points2.Clear()
                    Points2.Add(pClickedPntZ.X, pClickedPntZ.Y)
                    pApProgMgr.pUtils.AddGraphicPoint(pClickedPnt, pMap, 8, pMoveColor, 0, "mvpnt", True, 0, True)
                End If
                '
                If Not (pPointStart Is Nothing) And Not (pPointEnd Is Nothing) Then
                    dslp = pPointStart.Y - pPointEnd.Y
                    dMap = pPointEnd.X - pPointStart.X
                    If dslp <> 0 And dMap <> 0 Then
                        dslp = (pClickedPntZ.Y - pPointEnd.Y) / dslp
                        dMap = (pClickedPntZ.X - pPointStart.X) / dMap
                    End If
                End If
                ' VB names ignore case, so dSlp here resolves to the local dslp. "Slope="
                ' therefore prints the same value as rz, not the averaged slope set in setPoints.
                sMsg0 = sMsg0 & " Slope=" & VB.Format(dSlp, "0.000") _
                      & IIf(ddslp = -9999, "", ", Slope(p)=" & VB.Format(ddslp, VB.Format("0.000", ""))) _
                      & " ( n=" & cPointsZ.PointCount & ", r=" & VB.Format(dMap, "0.000") & ", rz=" & VB.Format(dslp, "0.000") & ")"
                pApProgMgr.SetMsg(sMsg0)
            End If
            '
        Catch ex As Exception
            pApProgMgr.SetMsg("Chart_MouseMove: " & ex.ToString)
        Finally
        End Try
    End Sub ''Chart_MouseMove
    ''' <summary>
    ''' Key code 16 is Shift. After the first press the handler detaches itself so auto-repeated
    ''' KeyDown events do not count again. nTickCnt counts distinct presses for the status message.
    ''' </summary>
    Private Sub TChart1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TChart1.KeyDown
        '
        If bShiftKeyDown = False Then
            If e.KeyValue = 16 Then
                bShiftKeyDown = True
                nTickCnt = nTickCnt + 1
                pApProgMgr.SetMsg("From TChart1_KeyDown: nTickcnt=" & nTickCnt)
                RemoveHandler Me.TChart1.KeyDown, AddressOf Me.TChart1_KeyDown
            End If
        End If
    End Sub
    ''' <summary>
    ''' Releasing Shift re-attaches the KeyDown handler and ends the marker-follow mode used by the
    ''' mouse move.
    ''' </summary>
    Private Sub TChart1_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TChart1.KeyUp
        '
        If e.KeyValue = 16 Then
            AddHandler Me.TChart1.KeyDown, AddressOf Me.TChart1_KeyDown
            pApProgMgr.SetMsg("From TChart1_KeyUp: nTickcnt=" & nTickCnt)
            bShiftKeyDown = False
        End If
    End Sub
    Private Sub TChart1_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TChart1.MouseDown
        '
    End Sub
    ''' <summary>
    ''' Click handling. A hit on the marker alone offers to remove it. A hit on a vertex or line
    ''' marks the position and computes the local slope. A right click then either exports the
    ''' profile (Shift held) or splits the river at that position. Any edit session started here is
    ''' closed in Finally.
    ''' </summary>
    Private Sub TChart1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TChart1.MouseUp
        If pApProgMgr Is Nothing Then
            Exit Sub
        End If
        Dim pWorkspace As IWorkspace
        Dim bEditing As Boolean
        Try
            Dim nClickedIndex0, nClickedIndex1, nClickedIndex2 As Integer
            Dim pClickedPnt, pClickedPntZ As IPoint
            Dim pPnt, pPnt1 As IPoint
            Dim dMap As Double
            Dim pPnt_, pPnt1_ As IPoint
            Dim pPnt0_ As IPoint
            Dim ddx, ddy As Double
            Dim sMsg0 As String
            '
            Dim dvalX As Double
            Dim pHashTable As Hashtable
            '
            ddslp = -9999
            dMap = 0
            '
            pClickedPnt = Nothing
            pClickedPntZ = Nothing
            bEditing = False
            '
            'Find which point we clicked on...
            '
            Dim ptScreen As New System.Drawing.Point(e.X, e.Y)
            nClickedIndex0 = Me.TChart1.Series(0).Clicked(ptScreen)
            nClickedIndex1 = Me.TChart1.Series(1).Clicked(ptScreen)
            nClickedIndex2 = Me.TChart1.Series(2).Clicked(ptScreen)
            Dim iRes As Integer
            ' Only the marker series was hit: after a Yes, both the chart marker and every "mvpnt"
            ' map graphic are removed.
            If nClickedIndex0 < 0 And nClickedIndex1 < 0 And (nClickedIndex2 >= 0) Then
                iRes = MsgBox("Remove the selected points ?", vbYesNo)
                If iRes = vbYes Then
                    Points2.Clear()
                    pApProgMgr.pUtils.RemoveElementsByName(pMap, "mvpnt")
                    pActiveView.Refresh()
                End If
            End If
            If (nClickedIndex0 >= 0) Or (nClickedIndex1 >= 0) Then
                'We clicked the point... 
                Points2.Clear()
                If nClickedIndex0 >= 0 Then
                    'The point was clicked...
                    '
                    '
                    pClickedPnt = cPoints.Point(nClickedIndex0)
                    pClickedPntZ = cPointsZ.Point(nClickedIndex0)
                    Points2.Add(pClickedPntZ.X, pClickedPntZ.Y)
                    ' Neighbours for the local slope: the first vertex uses 0 and 1, the last uses
                    ' n-2 and n-1, and an interior vertex uses i-1 and i+1. Example: neighbours
                    ' (10,100) and (30,96) give ddx 20, ddy 4, slope 0.2, where a positive value
                    ' means falling elevation.
                    If nClickedIndex0 = 0 Then
                        pPnt_ = cPointsZ.Point(nClickedIndex0)
                        pPnt1_ = cPointsZ.Point(nClickedIndex0 + 1)
                    ElseIf (nClickedIndex0 = cPoints.PointCount - 1) Then
                        pPnt_ = cPointsZ.Point(nClickedIndex0 - 1)
                        pPnt1_ = cPointsZ.Point(nClickedIndex0)
                    Else
                        pPnt_ = cPointsZ.Point(nClickedIndex0 - 1)
                        pPnt1_ = cPointsZ.Point(nClickedIndex0 + 1)
                    End If

                Else
                    'The line was clicked...
                    If nClickedIndex1 < Me.TChart1.Series(1).Count - 1 Then
                        dvalX = Me.TChart1.Series(1).XScreenToValue(e.X)
                        pPnt = cPointsZ.Point(nClickedIndex1)
                        pPnt1 = cPointsZ.Point(nClickedIndex1 + 1)
                        pPnt_ = pPnt
                        pPnt1_ = pPnt1
                        If (pPnt1.X - pPnt.X) <> 0 Then
                            dMap = (dvalX - pPnt.X) / (pPnt1.X - pPnt.X)
                            pClickedPntZ = New PointClass
                            pClickedPntZ.X = pPnt.X + (pPnt1.X - pPnt.X) * dMap
                            pClickedPntZ.Y = pPnt.Y + (pPnt1.Y - pPnt.Y) * dMap
                            '
                            pPnt = cPoints.Point(nClickedIndex1)
                            pPnt1 = cPoints.Point(nClickedIndex1 + 1)
                            pClickedPnt = New PointClass
                            pClickedPnt.X = pPnt.X + (pPnt1.X - pPnt.X) * dMap
                            pClickedPnt.Y = pPnt.Y + (pPnt1.Y - pPnt.Y) * dMap
                            Points2.Add(pClickedPntZ.X, pClickedPntZ.Y)
                        End If

                    End If
                End If

                If Not (pPnt_ Is Nothing) And Not (pPnt1_ Is Nothing) Then
                    ddx = pPnt1_.X - pPnt_.X
                    ' Only a positive distance step gives a slope. Otherwise ddslp keeps the -9999
                    ' set above.
                    If ddx > 0 Then
                        ddy = pPnt_.Y - pPnt1_.Y
                        ddslp = ddy / ddx
                    End If
                End If
            End If

            ' Nothing below runs unless a position was resolved, so a marker-only click or a
            ' segment with zero length ends here.
            If Not (pClickedPnt Is Nothing) Then
                sMsg0 = "x=" & VB.Format(pClickedPnt.X, "0.0000") & ", y=" & VB.Format(pClickedPnt.Y, "0.0000")
                pApProgMgr.pUtils.AddGraphicPoint(pClickedPnt, pMap, 8, pMoveColor, 0, "mvpnt", True, 0, True)
                sMsg0 = sMsg0 & " Distance=" & VB.Format(pClickedPntZ.X, "0.00") & " Elevation=" & VB.Format(pClickedPntZ.Y, "0.00")
                sMsg0 = sMsg0 & " Slope=" & VB.Format(dSlp, "0.000") _
                      & IIf(ddslp = -9999, "", ", Slope(p)=" & VB.Format(ddslp, VB.Format("0.000", ""))) _
                      & " ( n=" & cPointsZ.PointCount & ", r=" & VB.Format(dMap, "0.000") & ")"
                pApProgMgr.SetMsg(sMsg0)

                '
                If (e.Button = MouseButtons.Right) Then
                    'We will want to split the line...
                    'Mark the split point and ask if we want it...
                    '
                    If Not (pMap Is Nothing) Then
                        'We will want to split the line...
                        'Mark the split point and ask if we want it...
                        Dim pK As New Microsoft.VisualBasic.Devices.Keyboard
                        ' Holding Shift skips the layer check because that path only exports the
                        ' profile. Otherwise every configured layer with neither a layer nor a
                        ' table is listed, numbered from 1.
                        If (bAllLayersOK = False) AndAlso (pK.ShiftKeyDown = False) Then
                            sMsg0 = "The split function is disabled. " & vbNewLine _
                                    & "Please set the following layers and try again: "
                            Dim i As Integer = 1
                            For Each pLayer As ApFramework.ApLayer In m_apLayers.Values
                                If (pLayer.pLayer Is Nothing) And (pLayer.pTable Is Nothing) Then
                                    sMsg0 = sMsg0 & vbNewLine & i & ". " & pLayer.TagName & "[" & pLayer.Name & "]"
                                    i = i + 1
                                End If
                            Next
                            ApFramework.ApConfigBasic.ShowMsg(sMsg0, vbOKOnly, "Split a river line at the selected location.", False, -1)
                        Else
                            Dim bOK As Boolean = True
                            ' Before a split, the "Line2Profile" layer must exist and have fields.
                            ' Every river field needed for splitting must be found by tag with an
                            ' index of at least 0 after re-reading the indexes against that
                            ' layer's feature class.
                            If Not (pK.ShiftKeyDown) Then

                                Dim pFieldsRiver As ApFramework.ApFields = HMSFunctions.GetRiverFieldsForSplitting()

                                Dim pLyr As ApLayer = m_apLayers.GetApLayerByTagName("Line2Profile")
                                If pLyr Is Nothing Then
                                    bOK = False
                                ElseIf pLyr.Fields Is Nothing Then
                                    bOK = False
                                End If
                                Dim pFL As IFeatureLayer = Nothing
                                Dim pFC As IFeatureClass = Nothing
                                If bOK Then
                                    pFL = pLyr.pLayer
                                    pFC = pFL.FeatureClass
                                    pLyr.Fields.UpdateFieldsIndex(pFC)
                                End If
                                Dim pFLine As ApField
                                If bOK Then
                                    For Each pFLine In pFieldsRiver.Values
                                        Dim [oF] As ApFramework.ApField
                                        [oF] = pLyr.Fields.GetApFieldByTagName(pFLine.TagName)
                                        If [oF] Is Nothing Then
                                            bOK = False
                                            Exit For
                                        End If
                                        If [oF].index < 0 Then
                                            bOK = False
                                            Exit For
                                        End If
                                    Next
                                End If
                                If Not (bOK) Then
                                    sMsg0 = "The split function is disabled - required fields not found." & vbNewLine
                                    sMsg0 = sMsg0 & "Check the following required fields on "
                                    ' Lists every required field tag, not only the missing ones,
                                    ' because the loop above stops at the first failure.
                                    sMsg0 = sMsg0 & If(pLyr Is Nothing, " the line", pLyr.Name) & " layer:"
                                    Dim i As Integer = 0
                                    For Each pFLine In pFieldsRiver.Values
                                        i = i + 1
                                        sMsg0 = sMsg0 & vbNewLine & i & ". " & pFLine.TagName
                                    Next
                                    ApFramework.ApConfigBasic.ShowMsg(sMsg0, vbOKOnly, "Split a river line at the selected location.", False, -1)
                                End If
                            End If
                            If bOK Then

                                ' Shift was held at the time of the right click: export the
                                ' profile instead of splitting.
                                If pK.ShiftKeyDown Then
                                    Dim bGoodExp As Boolean = True
                                    Dim sF As SaveFileDialog
                                    sF = New SaveFileDialog
                                    sF.Title = "Select a file to save the profile (X,Y,Z and Length measured from starting point of the line)."
                                    sF.Filter = "(*.txt) |*.txt|(*.*) |*.*"
                                    Dim sFile As String
                                    If sF.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                                        sFile = sF.FileName
                                        '
                                        Dim fs As FileStream = Nothing
                                        Dim sw As StreamWriter = Nothing
                                        Dim i As Integer
                                        Dim sL, sTmp As String
                                        Try
                                            Dim cEG As Double
                                            fs = New FileStream(sFile, FileMode.Create)

                                            sw = New StreamWriter(fs)
                                            i = 0
                                            '
                                            cEG = 0
                                            sL = "X, Y, Z, Length"
                                            sw.WriteLine(sL)
                                            ' One row per vertex: map X, map Y, Z from the profile
                                            ' collection, and the running straight-line distance
                                            ' between successive map points. Example: (0,0) then
                                            ' (3,4) gives Lengths 0 and 5. A vertex that throws is
                                            ' skipped without a row, and the next length is then
                                            ' measured from the last written point.
                                            For i = 0 To cPoints.PointCount - 1
                                                Try
                                                    '
                                                    pPnt = cPoints.Point(i)
                                                    pPnt1 = cPointsZ.Point(i)
                                                    If i = 0 Then
                                                        cEG = 0
                                                    Else
                                                        cEG = cEG + (((pPnt.X - pPnt0_.X) * (pPnt.X - pPnt0_.X) + (pPnt.Y - pPnt0_.Y) * (pPnt.Y - pPnt0_.Y)) ^ 0.5)
                                                    End If
                                                    sTmp = pPnt.X & ", " & pPnt.Y & ", " & pPnt1.Z & ", " & cEG
                                                    sw.WriteLine(sTmp)
                                                    pPnt0_ = pPnt
                                                Catch ex As Exception

                                                End Try
                                            Next i
                                            bGoodExp = True
                                        Catch ex As Exception
                                            ' If writing fails, the exception text is added to the
                                            ' file itself when the writer exists, and the open
                                            ' prompt below is skipped.
                                            If sw IsNot Nothing Then sw.WriteLine(ex.ToString)
                                            bGoodExp = False
                                        Finally
                                            If (sw IsNot Nothing) Then
                                                sw.Close()
                                            End If
                                            If Not (fs Is Nothing) Then
                                                fs.Close()
                                            End If
                                            sw = Nothing
                                            fs = Nothing
                                            GC.Collect()
                                        End Try
                                        If bGoodExp Then

                                            sTmp = "Would you like to open the file ? " & vbNewLine _
                                                 & "Profile = " & sFile
                                            i = ApFramework.ApConfigBasic.ShowMsg(sTmp, vbYesNo, "Export a line profile.", False, -1)
                                            If i = vbYes Then
                                                sTmp = "notepad """ & sFile & """"
                                                Shell(sTmp, AppWinStyle.NormalFocus, False, -1)
                                            End If
                                        End If
                                    End If

                                Else

                                    ' Shows the proposed split point as a larger blue "sppnt"
                                    ' graphic. It is removed again only if the user answers No.
                                    pApProgMgr.pUtils.AddGraphicPoint(pClickedPnt, pMap, 10, pSplitColor, 2, "sppnt", True, 0, True)
                                    iRes = MsgBox("Split the river at the specified point ? ", vbYesNo, "Split a river line at the selected location.")
                                    If iRes = vbNo Then
                                        pApProgMgr.pUtils.RemoveElementsByName(pMap, "sppnt")
                                        pActiveView.Refresh()
                                    Else
                                        ' The edit workspace comes from the river feature class
                                        ' passed to setPoints, not from the "Line2Profile" layer
                                        ' checked above.
                                        Dim pDS As IDataset = pRivFC
                                        pWorkspace = pDS.Workspace
                                        pHashTable = New Hashtable
                                        pHashTable.Add(HMSConfig.C_APPROGMGR, pApProgMgr)
                                        pHashTable.Add(HMSConfig.C_APPLICATION, pApp)
                                        pHashTable.Add(HMSConfig.C_MAP, pMap)
                                        pHashTable.Add(HMSConfig.C_MSG, sMsg)
                                        pHashTable.Add(HMSConfig.C_NAME, "")
                                        pHashTable.Add(pApProgMgr.GetResString(ApConfigWork.ApKeyConstants.C_APLAYERS), m_apLayers)
                                        pHashTable.Add("ISBATCH", False)
                                        pHashTable.Add("USERPNT", pClickedPnt)
                                        ' The split search distance is 5% larger than the one
                                        ' given to init. Example: 10 becomes 10.5.
                                        pHashTable.Add("SEARCHDIST", nSearch * 1.05)

                                        ' doRiverSplit's result becomes bEditing, which the
                                        ' Finally block passes to stopEditor together with sMsg.
                                        ApConfig.startEditor(pWorkspace, pRivFC)
                                        bEditing = HMSFunctions.doRiverSplit(pHashTable)
                                    End If

                                End If
                                pK = Nothing
                            End If
                        End If
                    End If
                End If
            End If
            '
        Catch ex As Exception
            pApProgMgr.SetMsg("Chart_MouseDown: " & ex.ToString)
            bEditing = False
        Finally
            ' pWorkspace is assigned only on the split path, so the editor is stopped only after a
            ' split was attempted. An exception sets bEditing to False first.
            If Not (pWorkspace Is Nothing) Then
                ApConfig.stopEditor(pWorkspace, bEditing, sMsg)
            End If
        End Try
    End Sub
    Private Sub TChart1_Click(sender As Object, e As System.EventArgs) Handles TChart1.Click

    End Sub

End Class
