' Supplies shared helpers for building elevation profiles along connected river lines on top of
' the ApConfig base. The helpers find configured layers, trace features through ID fields, drape
' 2D polylines on a DEM raster and turn 3D polylines into distance-elevation points. The methods
' share data shapes. TracingViaNextDownID fills hashtables keyed by tracing order. The
' Get3DPolylines methods read such tables, orient each line to continue from the one before it and
' assign Z values. The GetLengthPoints methods read tables of 3D polylines and set X to cumulative
' distance and Y to elevation. Line tables are read by the integer keys 0 to Count-1, so they must
' be keyed consecutively from 0.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Collections
Imports System.Xml

''' <summary>
''' Every member is Shared or a constant, so the class is used without creating an instance.
''' </summary>
Public Class ApConfigProfilorAH

    Inherits ApConfig

    Public Const MISSINGCODE As Integer = -9999
    Public Const MSG_Cancel As String = "Operation cancelled by the user!"
    Public Const CATName As String = "Arc Hydro Tools"
    Public Const TMPNAME_LINE As String = "xxriv"
    Public Const TMPNAME_POLY As String = "xxply"
    Public Const TMPNAME_POINT As String = "xxpnt"

    Public Const C_Threshold As String = "Threshold"

    Public Const UniqueIDMgrName As String = "ESRI.PRIREFEN.ApUniqueIDMgrExt.UniqueIDMgr"
    ''' <summary>
    ''' Shared, so one help file name serves every caller in the process; FindLayers appends it
    ''' directly to ApConfig.getExePath, so setting helpFileName changes the help file for all later
    ''' calls.
    ''' </summary>
    Private Shared mHelpFileName As String = "ARCHYDRO.chm"
    Public Shared Property helpFileName() As String
        Get
            Return ApConfigProfilorAH.mHelpFileName
        End Get
        Set(ByVal Value As String)
            ApConfigProfilorAH.mHelpFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Appended directly to ApConfig.getExePath in FindLayers, so the configuration file is looked
    ''' up under that path, and its node name is read before any layer lookup.
    ''' </summary>
    Public Const ConfigFileName As String = "ApProfilorAH.Config"

#Region "Methods..."


    '''****************************************************************
    ''' <Summary>
    ''' To Create look up list for Layers that are Found 
    ''' </Summary>
    ''' <remarks>
    ''' </remarks>
    '''***************************************************************
    Public Shared Function FindLayers(ByRef cApLayers As ApLayers, ByVal sHelpTopic As String, ByRef sMsg As String) As Integer
        Dim lngStartTime As Long
        lngStartTime = System.DateTime.Now.Ticks
        ' Starts at rcOK and ends as either the FindApLayers result or rcFAILED when anything in
        ' the Try block throws; the caller receives it unchanged.
        Dim lResult As Integer = rcOK
        Dim iButtonOnly As Integer = cButtonOK


        Try

            Dim iCurProgressMax As Integer
            iCurProgressMax = 0

            Dim sTitle As String = "Data Management."
            ' Built on each call from the shared helpFileName and passed to FindApLayers together
            ' with sHelpTopic.
            Dim sHelpFileName As String = ApConfig.getExePath + helpFileName

            Const iHandleGraph = 1
            Const iNoGraph = 0
            Const iHaveDatum = 1
            Const iNoDatum = 0

            Const iVerify = 1
            ' The verify flag handed to FindApLayers takes the value of iVerify, 1.
            Dim iSkipVerify = iVerify

            Const iUseUserForm = 1
            Const iUseCustForm = 0
            ' Layout values for the layer form: one column, a 5-unit gap, minimum input and label
            ' widths of 100 and 110, and a character-to-width factor of 0.85, slightly above the
            ' 0.75 default that FindApLayersDataMgr uses.
            Const nCols As Integer = 1
            Const iGap As Integer = 5     'variable gap '
            Const iMinInputWidth As Integer = 100
            Const iMinLabelWidth As Integer = 110
            Const dChar2Width As Double = 0.85
            Dim iUseDescName As Integer = 1  'Use GENDescription for label instaedof GENName
            Dim oApForm As ApForm = Nothing
            Dim sConfigFile As String = ApConfig.getExePath + ConfigFileName
            Dim sConfigNodeName As String

            ' Only the node name read from the configuration file reaches FindApLayers, not the
            ' file path itself.
            sConfigNodeName = ApConfig.ConfigNodeName(sConfigFile)

            ' With iUseCustForm fixed at 0, oApForm reaches FindApLayers as Nothing and
            ' iUseDescName keeps its initial value of 1.
            If iUseCustForm = 0 Then
                oApForm = Nothing
            Else
                oApForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' All lookup work happens in ApConfig.FindApLayers; cApLayers and sMsg are passed
            ' ByRef so FindApLayers can fill them for the caller.
            lResult = ApConfig.FindApLayers(cApLayers, sConfigNodeName, sMsg, sTitle, sHelpFileName, sHelpTopic, _
                iSkipVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, oApForm)


        Catch ex As Exception
            ' Any exception, including one raised while reading the configuration, becomes
            ' rcFAILED with a message tagged with this method's name so the source can be found.
            lResult = rcFAILED
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return lResult
    End Function

    ''' <summary>
    ''' Finds the layers defined in an ApLayers configuration node; all of them are input layers that may be empty
    ''' </summary>
    Public Shared Function FindApLayersDataMgr(ByVal pApLayersNode As XmlNode, ByVal ConfigNodeName As String, ByRef sMsg As String, _
                                               ByVal sTitle As String, ByVal sHelpFileName As String, ByVal sHelpTopic As String, _
                                               Optional ByVal iVerify As Integer = 1, Optional ByVal iUseCustForm As Integer = 0, _
                                               Optional ByVal nCols As Integer = 1, Optional ByVal iGap As Integer = 5, _
                                               Optional ByVal iMinInputWidth As Integer = 100, Optional ByVal iMinLabelWidth As Integer = 110, _
                                               Optional ByVal dChar2Width As Double = 0.75, Optional ByVal iUseDescName As Integer = 1, _
                                               Optional ByVal oApForm As ApForm = Nothing) As Integer
        Dim cApLayers As ApLayers
        ' Never assigned on the two message-box paths, so those paths return 0, the Integer
        ' default.
        Dim lResult As Integer
        If pApLayersNode Is Nothing Then
            MsgBox("ApLayers node is nothing")
        Else
            ' Builds the layer collection from the given node through apProgMgr.GetApLayers,
            ' passing "TagName"; unlike FindLayers, no configuration file is read here.
            cApLayers = apProgMgr.GetApLayers(pApLayersNode, "TagName")
            If Not cApLayers Is Nothing AndAlso cApLayers.Count > 0 Then
                ' Both flags are set on every layer before the lookup so FindApLayers sees them;
                ' the final argument 1 is passed here but not by FindLayers.
                For Each pApLayer As ApLayer In cApLayers.Values
                    pApLayer.ForInput = True
                    pApLayer.AllowNull = True
                Next
                lResult = ApConfig.FindApLayers(cApLayers, ConfigNodeName, sMsg, sTitle, sHelpFileName, sHelpTopic, _
                    iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, oApForm, 1)
            Else
                ' A Nothing or empty collection stops here and shows the node's full XML so the
                ' faulty definition can be seen.
                MsgBox("In valid ApLayers definition node:" & vbCrLf & pApLayersNode.OuterXml)
            End If
        End If
        Return lResult
    End Function



    ''' <summary>
    ''' get polyline 3D: use feature class has Z (value) added but M is used to store Y-value
    ''' </summary>
    ''' <param name="htPolyline2D"></param>
    ''' <param name="htPolyline3D"></param>
    ''' <param name="pProgmgr"></param>
    ''' <param name="pDEMLayer"></param>
    ''' <param name="zScale"></param>
    ''' <param name="bInsertPoints"></param>
    ''' <param name="MaxInsertPoints"></param>
    ''' <param name="nBlockSize"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Get3DPolylinesIndexRasterBLK(ByVal htPolyline2D As Hashtable, _
                                                     ByRef htPolyline3D As Hashtable, _
                                                     ByVal pProgmgr As ApProgworkMgr, _
                                                     ByVal pDEMLayer As IRasterLayer, _
                                                     Optional ByVal zScale As Double = -1, _
                                                     Optional ByVal bInsertPoints As Boolean = False, _
                                                     Optional ByVal MaxInsertPoints As Integer = 100, _
                                                     Optional ByVal nBlockSize As Integer = 1024) As Boolean
        Dim pPolyline3D2 As IPolyline
        Dim pPolyline3D As IPolyline
        Dim pPolyline2D As IPolyline
        Dim lr, nLpts As Integer
        Dim bResult As Boolean
        Dim i, j, nXYPoints As Integer
        Dim dEstLength, dLength As Double
        Dim pLastPoint As IPoint = Nothing
        Dim pFirstPoint As IPoint = Nothing
        Dim pPnt, pPntTmp As IPoint
        Dim pNewPt, pPntCol2D, pPntCol3D As IPointCollection
        Dim lStartTick As Long
        Dim lStartI, lEndI, lStepI, nPts As Long
        Dim pRelOp As IRelationalOperator
        Dim pPnt1 As IPoint
        Dim pNewPnt As IPoint
        Dim pLine As IPolyline
        Dim pSR As ISpatialReference = Nothing

        lStartTick = System.DateTime.Now.Ticks
        Dim nInsertPoints As Integer
        Dim dXY As Double
        Dim ii As Integer
        Dim dInsertDis As Double
        Dim htCurves As New Hashtable
        ' Any exception, such as a missing key in htPolyline2D or a key 0 already present in
        ' htPolyline3D, lands in the Catch and returns False; the Finally still logs the vertex
        ' count reached so far.
        Try
            ' htPolyline3D is ByRef, so a table created here goes back to the caller.
            If htPolyline3D Is Nothing Then
                htPolyline3D = New Hashtable
            End If
            Dim pRaster As IRaster = pDEMLayer.Raster

            ' The mean X cell size is the buffer distance within which two line ends count as
            ' joined.
            Dim _CellSize As Double = CType(pRaster, IRasterProps).MeanCellSize.X
            dInsertDis = _CellSize

            ' A negative zScale means the value comes from the raster: the Z unit conversion
            ' factor of the DEM's spatial reference, or 1 if that lookup fails.
            If zScale < 0 Then
                Dim bRet As Boolean = GetDatasetZFactor(CType(pRaster, IGeoDataset), zScale)
                If bRet = False Then
                    zScale = 1
                End If
            End If


            lr = 0
            ' Lines are read with keys 0 through Count-1 in that order, and each is oriented
            ' against the end of the line processed before it, so key order must follow the path.
            For i = 0 To htPolyline2D.Count - 1
                pPolyline2D = htPolyline2D(i)
                pPolyline3D = New Polyline
                pPntCol3D = pPolyline3D
                CType(pPolyline3D, IZAware).ZAware = True
                pPntCol2D = pPolyline2D
                nLpts = pPntCol2D.PointCount
                lr = lr + nLpts

                s = ""  'redul log message
                ' The line with key 0 is always taken forward; from key 1 on, the direction is
                ' chosen so the line starts where the previous one ended, within one cell.
                If i > 0 Then
                    If i = 1 Then
                        pRelOp = CType(pFirstPoint, ITopologicalOperator).Buffer(_CellSize)
                        If pRelOp.Disjoint(pPntCol2D.Point(0)) = False OrElse pRelOp.Disjoint(pPntCol2D.Point(pPntCol2D.PointCount - 1)) = False Then
                            CType(htCurves.Item(0), IPolycurve).ReverseOrientation()
                            pLastPoint = pFirstPoint
                        End If
                    End If
                    pRelOp = CType(pLastPoint, ITopologicalOperator).Buffer(_CellSize)
                    If pRelOp.Disjoint(pPntCol2D.Point(0)) = True Then
                        lStartI = nLpts - 1
                        lEndI = 0
                        lStepI = -1
                    Else
                        lStartI = 0
                        lEndI = nLpts - 1
                        lStepI = 1
                    End If
                Else
                    lStartI = 0
                    lEndI = nLpts - 1
                    lStepI = 1
                End If

                ' Walks the vertices forward or backward as chosen above; pLastPoint ends as the
                ' last vertex visited, which is this line's far end in chain order.
                For i1 = lStartI To lEndI Step lStepI
                    pPntTmp = pPntCol2D.Point(i1)
                    If Not pPntTmp Is Nothing Then
                        pLastPoint = pPntTmp
                        If pSR Is Nothing Then
                            pSR = pPntTmp.SpatialReference
                        End If
                    End If

                    If Not pPntTmp.IsEmpty Then
                        pPnt = New Point
                        CType(pPnt, IZAware).ZAware = True
                        pPnt.X = pPntTmp.X
                        pPnt.Y = pPntTmp.Y
                        pPntCol3D.AddPoint(pPnt)

                    End If

                    If bInsertPoints = True Then
                        If i1 <> lEndI Then
                            dXY = _CellSize
                            pPnt1 = pPntCol2D.Point(i1 + 1)
                            dLength = Math.Sqrt((pPnt1.X - pPntTmp.X) * (pPnt1.X - pPntTmp.X) + (pPnt1.Y - pPntTmp.Y) * (pPnt1.Y - pPntTmp.Y))
                            If dLength > _CellSize Then
                                nInsertPoints = CInt(dLength / dXY)
                                If MaxInsertPoints > 1 Then
                                    If nInsertPoints > MaxInsertPoints Then
                                        dXY = dLength / MaxInsertPoints
                                        nInsertPoints = MaxInsertPoints
                                    End If
                                End If
                                If nInsertPoints > 1 Then
                                    pLine = New Polyline
                                    pLine.SpatialReference = pSR
                                    With CType(pLine, IPointCollection)
                                        .AddPoint(pPntTmp)
                                        .AddPoint(pPnt1)
                                    End With
                                    For j = 1 To nInsertPoints - 1
                                        pNewPnt = New Point
                                        pLine.QueryPoint(esriSegmentExtension.esriNoExtension, j * dXY, False, pNewPnt)
                                        If Not pNewPnt.IsEmpty Then
                                            pPnt = New Point
                                            CType(pPnt, IZAware).ZAware = True
                                            pPnt.X = pNewPnt.X
                                            pPnt.Y = pNewPnt.Y

                                            pPntCol3D.AddPoint(pPnt)

                                        End If

                                    Next

                                End If
                            End If
                        End If
                    End If
                Next
                'end of points loop 

                If i = 0 Then
                    ' Recorded after the first line's loop so the check at key 1 can compare
                    ' against that line's start.
                    pFirstPoint = pPntCol2D.Point(0)
                End If
                ' Lines walked backward are cloned before reversing, so htPolyline2D keeps their
                ' original orientation while htCurves receives them in chain order.
                If lStepI = -1 Then
                    pPolyline2D = CType(CType(pPolyline2D, IClone).Clone(), IPolyline)
                    pPolyline2D.ReverseOrientation()
                End If
                htCurves.Add(i, pPolyline2D)

            Next

            ' Joins all oriented lines into one Z-aware vertex sequence; where consecutive lines
            ' share an end vertex, it appears twice, once from each line.
            Dim nCurves As Integer = htCurves.Count
            Dim pCurve2D As IPolyline = New Polyline
            CType(pCurve2D, IZAware).ZAware = True
            Dim pPntCol As IPointCollection = pCurve2D
            For i = 0 To nCurves - 1
                Dim pPntColTmp As IPointCollection = CType(htCurves(i), IPolyline)
                pPntCol.AddPointCollection(pPntColTmp)
            Next

            ' Densifying and raster sampling happen in RasterGetZValues with square blocks of
            ' nBlockSize; pPolyline3D2 is Nothing here, so RasterGetZValues creates the output
            ' polyline.
            RasterGetZValues(pRaster, pPntCol, pPolyline3D2, "", nBlockSize, nBlockSize, zScale, bInsertPoints, MaxInsertPoints)

            ' The result is one merged polyline stored under key 0, not one per input line.
            htPolyline3D.Add(0, pPolyline3D2)


            Return True
        Catch ex As Exception
            ' The log gets the full exception text; the caller only sees False.
            Write2Log("Get3DPolyLines: " & ex.ToString, False)
            Return False
        Finally
            ' lr counts every vertex of the input lines, before any densifying.
            Write2Log("Get3DPolyLines: nPoints=" & lr, True, lStartTick)

        End Try

    End Function


    ''' <summary>
    ''' Builds 3D polylines by assigning raster (DEM) elevations to the vertices of 2D polylines
    ''' </summary>
    ''' <param name="htPolyline2D"></param>
    ''' <param name="htPolyline3D"></param>
    ''' <param name="pProgmgr"></param>
    ''' <param name="pDEMLayer"></param>
    ''' <param name="zScale"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Get3DPolylinesIndex(ByVal htPolyline2D As Hashtable, _
                                         ByRef htPolyline3D As Hashtable, _
                                         ByVal pProgmgr As ApProgworkMgr, _
                                         ByVal pDEMLayer As IRasterLayer, _
                                         Optional ByVal zScale As Double = -1, _
                                         Optional ByVal bInsertPoints As Boolean = False, _
                                         Optional ByVal MaxInsertPoints As Integer = 100, _
                                         Optional ByVal is3DLine As Boolean = False, _
                                         Optional ByRef htPolyline3D2 As Hashtable = Nothing) As Boolean
        Dim pPolyline3D2 As IPolyline
        Dim pPolyline3D As IPolyline
        Dim pPolyline2D As IPolyline
        Dim pCurve2D As IPolyline
        Dim pCurve3D As IPolyline
        Dim lr, nLpts As Integer
        Dim pIdentify As IIdentify = Nothing
        Dim bResult As Boolean
        Dim k, i, j, nXYPoints As Integer
        Dim dEstLength, dLength As Double
        Dim pLastPoint As IPoint = Nothing
        Dim pFirstPoint As IPoint = Nothing
        Dim pPnt, pPntTmp, pPntZ2 As IPoint
        Dim sMapTip As String
        Dim pPntCol2D, pPntCol3D, pPolyline3D2Col As IPointCollection
        Dim lStartTick As Long
        Dim lStartI, lEndI, lStepI, nPts As Long
        Dim pRelOp As IRelationalOperator
        Dim pPnt1 As IPoint
        Dim pNewPnt As IPoint
        Dim pLine As IPolyline
        Dim pSR As ISpatialReference = Nothing
        Dim pIRasterIdentify As ESRI.ArcGIS.Carto.IRasterIdentifyObj
        Dim paIds As esriSystem.IArray

        lStartTick = System.DateTime.Now.Ticks
        Dim nInsertPoints As Integer
        Dim dXY As Double
        Dim ii As Integer
        Dim dInsertDis As Double
        Dim pCol As IZAware
        Dim _CellSize As Double
        Dim htCurves As New Hashtable
        ' Any exception makes this return False, including a key that already exists in one of the
        ' caller's output tables.
        Try
            If htPolyline3D Is Nothing Then
                htPolyline3D = New Hashtable
            End If
            ' A second output table is created only with a DEM and is3DLine True; its polylines
            ' keep the input Z values alongside the DEM-based ones.
            If Not pDEMLayer Is Nothing Then
                If is3DLine = True Then
                    htPolyline3D2 = New Hashtable
                End If
            End If

            If Not pDEMLayer Is Nothing Then
                ' The raster layer is queried through IIdentify, with one call per output vertex,
                ' rather than by reading pixel blocks.
                pIdentify = pDEMLayer
                Dim pRaster As IRaster = pDEMLayer.Raster

                _CellSize = CType(pRaster, IRasterProps).MeanCellSize.X
                dInsertDis = _CellSize

                If zScale < 0 Then
                    Dim bRet As Boolean = GetDatasetZFactor(CType(pRaster, IGeoDataset), zScale)
                    If bRet = False Then
                        zScale = 1
                    End If
                End If
            Else
                ' Without a DEM no scaling is applied, and each vertex keeps its own input Z in
                ' the Else branches below.
                zScale = 1
            End If


            lr = 0
            For i = 0 To htPolyline2D.Count - 1
                pPolyline2D = htPolyline2D.Item(i)
                pPolyline3D = New Polyline
                pPntCol3D = pPolyline3D
                CType(pPolyline3D, IZAware).ZAware = True
                ' pCurve3D is created whenever htPolyline3D2 exists, which includes a table passed
                ' in by the caller even when no DEM is given.
                If Not htPolyline3D2 Is Nothing Then
                    pCurve3D = New Polyline
                    pPolyline3D2Col = pCurve3D
                    CType(pCurve3D, IZAware).ZAware = True
                End If


                pPntCol2D = pPolyline2D
                nLpts = pPntCol2D.PointCount
                lr = lr + nLpts

                s = ""  'redul log message
                ' Orientation follows the same rules as in Get3DPolylinesIndexRasterBLK, except
                ' that the line reversed at key 1 is the already-built 3D polyline for key 0; the
                ' 2D lines are never reversed here, only walked in the chosen order.
                If i > 0 Then
                    If i = 1 Then
                        pRelOp = CType(pFirstPoint, ITopologicalOperator).Buffer(_CellSize)
                        If pRelOp.Disjoint(pPntCol2D.Point(0)) = False OrElse pRelOp.Disjoint(pPntCol2D.Point(pPntCol2D.PointCount - 1)) = False Then
                            CType(htPolyline3D.Item(0), IPolyline).ReverseOrientation()
                            pLastPoint = pFirstPoint
                        End If
                    End If
                    pRelOp = CType(pLastPoint, ITopologicalOperator).Buffer(_CellSize)
                    If pRelOp.Disjoint(pPntCol2D.Point(0)) = True Then
                        lStartI = nLpts - 1
                        lEndI = 0
                        lStepI = -1
                    Else
                        lStartI = 0
                        lEndI = nLpts - 1
                        lStepI = 1
                    End If
                Else
                    lStartI = 0
                    lEndI = nLpts - 1
                    lStepI = 1
                End If

                For i1 = lStartI To lEndI Step lStepI
                    pPntTmp = pPntCol2D.Point(i1)
                    If Not pPntTmp Is Nothing Then
                        pLastPoint = pPntTmp
                        If pSR Is Nothing Then
                            pSR = pPntTmp.SpatialReference
                        End If
                    End If

                    ' Empty input vertices are skipped in both outputs.
                    If Not pPntTmp.IsEmpty Then
                        pPnt = New Point
                        pCol = pPnt
                        pCol.ZAware = True
                        pPnt.X = pPntTmp.X
                        pPnt.Y = pPntTmp.Y
                        If Not pIdentify Is Nothing Then
                            ' Identify returns an array of results for the point; only the first
                            ' element is used, and its MapTip text is taken as the cell value.
                            paIds = pIdentify.Identify(pPntTmp)
                            If Not paIds Is Nothing Then
                                pIRasterIdentify = paIds.Element(0)
                                If Not pIRasterIdentify Is Nothing Then
                                    sMapTip = pIRasterIdentify.MapTip
                                    ' A non-numeric MapTip drops the vertex from the DEM-based
                                    ' line, so that line can have fewer vertices than the input,
                                    ' while the is3DLine output below still gets the vertex.
                                    If IsNumeric(sMapTip) = True Then
                                        ' Example: a MapTip of "120.5" with zScale 2 gives Z =
                                        ' 241.
                                        pPnt.Z = CDbl(sMapTip) * zScale
                                        pPntCol3D.AddPoint(pPnt)
                                    End If
                                End If
                            End If
                            If is3DLine = True Then
                                pPntZ2 = New Point
                                pCol = pPntZ2
                                pCol.ZAware = True
                                pPntZ2.X = pPntTmp.X
                                pPntZ2.Y = pPntTmp.Y
                                pPntZ2.Z = pPntTmp.Z
                                pPolyline3D2Col.AddPoint(pPntZ2)
                            End If


                        Else
                            ' Without a DEM, the vertex keeps the Z of the input point.
                            pPnt.Z = pPntTmp.Z
                            pPntCol3D.AddPoint(pPnt)

                        End If
                    End If

                    ' Densifying adds points between each vertex and the one at index i1+1, spaced
                    ' one cell apart, with at most MaxInsertPoints intervals per segment.
                    If bInsertPoints = True Then
                        If i1 <> lEndI Then
                            dXY = _CellSize
                            pPnt1 = pPntCol2D.Point(i1 + 1)
                            dLength = Math.Sqrt((pPnt1.X - pPntTmp.X) * (pPnt1.X - pPntTmp.X) + (pPnt1.Y - pPntTmp.Y) * (pPnt1.Y - pPntTmp.Y))
                            If dLength > _CellSize Then
                                ' CInt rounds to the nearest integer, with ties going to even.
                                ' Example with a 10-unit cell: a 35-unit segment gives CInt(3.5)=4
                                ' and points at 10, 20 and 30. A 14-unit segment gives 1 and no
                                ' points. A 2000-unit segment gives 200, which is capped to 100
                                ' with spacing 20, so 99 points are added from 20 to 1980.
                                nInsertPoints = CInt(dLength / dXY)
                                ' The cap applies only when MaxInsertPoints is above 1; with 0 or
                                ' 1, the count follows the cell size alone.
                                If MaxInsertPoints > 1 Then
                                    If nInsertPoints > MaxInsertPoints Then
                                        dXY = dLength / MaxInsertPoints
                                        nInsertPoints = MaxInsertPoints
                                    End If
                                End If
                                ' Points are taken along a temporary two-point line at distances
                                ' j*dXY from its start, for j from 1 to nInsertPoints-1, so the
                                ' segment ends are not repeated.
                                If nInsertPoints > 1 Then
                                    pLine = New Polyline
                                    pLine.SpatialReference = pSR
                                    With CType(pLine, IPointCollection)
                                        .AddPoint(pPntTmp)
                                        .AddPoint(pPnt1)
                                    End With
                                    For j = 1 To nInsertPoints - 1
                                        pNewPnt = New Point
                                        pLine.QueryPoint(esriSegmentExtension.esriNoExtension, j * dXY, False, pNewPnt)
                                        If Not pNewPnt.IsEmpty Then
                                            pPnt = New Point
                                            pCol = pPnt
                                            pCol.ZAware = True
                                            pPnt.X = pNewPnt.X
                                            pPnt.Y = pNewPnt.Y
                                            If Not pIdentify Is Nothing Then

                                                paIds = pIdentify.Identify(pNewPnt)
                                                If Not paIds Is Nothing Then
                                                    pIRasterIdentify = paIds.Element(0)
                                                    If Not pIRasterIdentify Is Nothing Then
                                                        sMapTip = pIRasterIdentify.MapTip
                                                        If IsNumeric(sMapTip) = True Then
                                                            pPnt.Z = CDbl(sMapTip) * zScale
                                                            pPntCol3D.AddPoint(pPnt)
                                                        End If
                                                    End If
                                                End If
                                                If is3DLine = True Then
                                                    pPntZ2 = New Point
                                                    pCol = pPntZ2
                                                    pCol.ZAware = True
                                                    pPntZ2.X = pNewPnt.X
                                                    pPntZ2.Y = pNewPnt.Y
                                                    ' Linear interpolation of the input Z by distance.
                                                    ' Example: end Z values 10 and 20, dLength 50, dXY
                                                    ' 10 and j 2 give 10 + 10*20/50 = 14.
                                                    pPntZ2.Z = pPntTmp.Z + (pPnt1.Z - pPntTmp.Z) * j * dXY / dLength
                                                    pPolyline3D2Col.AddPoint(pPntZ2)
                                                End If


                                            Else
                                                ' Without a DEM, the inserted point takes the Z of
                                                ' the segment's starting vertex, not an interpolated
                                                ' value.
                                                pPnt.Z = pPntTmp.Z
                                                pPntCol3D.AddPoint(pPnt)
                                            End If

                                        End If

                                    Next

                                End If
                            End If
                        End If
                    End If
                Next
                'end of points loop 

                If i = 0 Then
                    pFirstPoint = pPntCol2D.Point(0)
                End If
                ' Output keys match input keys, with one polyline per input line.
                htPolyline3D.Add(i, pPolyline3D)
                If Not htPolyline3D2 Is Nothing Then
                    htPolyline3D2.Add(i, pCurve3D)
                End If
            Next


            Return True
        Catch ex As Exception
            Write2Log("Get3DPolyLinesIndex: " & ex.ToString)
            Return False
        Finally
            ' Reports the vertex count and elapsed time through the program manager even when the
            ' method failed.
            pApProgMgr.SetMsg("Get3DPolyLinesIndex: nPoints=" & lr & " dt=" & GetDSMsg(lStartTick))
        End Try

    End Function

    ' Gets the z factor used for z value unit conversion measure's linear unit/z linear unit (e.g feet/meter)
    'and returns it. If Z unit is not set xy unit will be used and a message will be shown.
    Public Shared Function GetDatasetZFactor(ByVal pDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset, _
    ByRef zFactor As Double, Optional ByVal sZUnitMsg As String = "") As Boolean


        Dim lStartTick As Long

        lStartTick = System.DateTime.Now.Ticks

        Dim pSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Dim pZUnit As ESRI.ArcGIS.Geometry.ILinearUnit
        Dim bRet As Boolean = True
        Try

            ' Defaults to 1, so a dataset with no spatial reference or no Z unit yields a factor
            ' of 1 and a True return.
            zFactor = 1
            sZUnitMsg = ""
            If Not pDataset Is Nothing Then
                pSpatialRef = pDataset.SpatialReference
                If Not pSpatialRef Is Nothing Then
                    pZUnit = pSpatialRef.ZCoordinateUnit
                    If pZUnit Is Nothing Then
                        sZUnitMsg = "Z-unit is not set: XY coordinate is used as Z-unit "
                    Else
                        ' The factor is the Z unit's ConversionFactor as defined by ILinearUnit.
                        zFactor = pZUnit.ConversionFactor
                    End If

                End If
            End If


            ' Returns False only when an exception occurs; callers in this class then set the
            ' factor to 1 themselves.
            bRet = True

        Catch ex As Exception
            bRet = False
        Finally
            Try
                ' -1 has every bit set, so this logs whenever the debug level is not 0; logging
                ' errors are swallowed so they cannot change the result.
                If (ApConfigBasic.ProgDebugLevel() And -1) <> 0 Then write2Log("ApFunctions.GetDatasetZFactor: ", True, lStartTick)
            Catch ex As Exception

            End Try
            pSpatialRef = Nothing
        End Try
        Return bRet
    End Function


    '''<summary>
    ''' Merge from HydroUtilities.GetLengthPoints
    ''' Get 2D points for Polyline cLZPoints (length, Z) are vertical polyline 
    ''' and cXYPoints (x, y) are from the 2D polylines
    ''' </summary>
    '''<param name= "htLines3D"></param>
    ''' <param name= "cLZPoints"></param>
    ''' <param name= "cXYPoints"></param>
    ''' <param name= "bFrom2To"></param>
    ''' <returns></returns>
    ''' 
    Public Shared Function GetLengthPointsIndex(ByVal htLines3D As Hashtable, ByRef cLZPoints As IPointCollection, ByRef cXYPoints As IPointCollection, ByVal bFrom2To As Boolean) As Integer
        Dim lStartTick As Long = System.DateTime.Now.Ticks
        Dim pPolyLine As IPolyline
        Dim pNewPnt, pPntGeo, pPnt, pAccumulLenPnt As ESRI.ArcGIS.Geometry.IPoint
        Dim pAccumulLenPC, pPntCol As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pClonePnt As ESRI.ArcGIS.esriSystem.IClone
        Dim dAccumulLen As Double = 0
        Dim lCount As Integer = 0
        Dim lNumPnts, k As Integer
        Dim dDist, dPerpendicularDistancefromPnt As Double
        Dim bLeft As Boolean
        Dim lRes As Integer
        Dim pAccumulLenPLY As IPolyline
        Try
            ' Output collections are created only when the caller passes Nothing; otherwise points
            ' are appended to the caller's collections.
            pAccumulLenPLY = New PolylineClass
            If cLZPoints Is Nothing Then cLZPoints = pAccumulLenPLY
            Dim pcXYPLY As IPolyline = New PolylineClass
            If cXYPoints Is Nothing Then cXYPoints = pcXYPLY
            dAccumulLen = 0
            ' Lines are read by keys 0 to Count-1; dAccumulLen carries the summed full length of
            ' all earlier lines, so X values continue across lines.
            For i = 0 To htLines3D.Count - 1
                '-----------------------------------------------------
                '' Line must be traced downstream  -> Polarity = 1
                '' Lines with NodalFunction element 
                '' Gets calculated downstream and upstream Area. 
                '-----------------------------------------------------


                pPolyLine = CType(htLines3D.Item(i), IPolyline)
                pPntCol = CType(pPolyLine, IPointCollection)
                lNumPnts = pPntCol.PointCount
                ' lCount counts all vertices, including empty ones that add no point, and becomes
                ' the return value.
                lCount = lCount + lNumPnts
                For j = 0 To lNumPnts - 1
                    pPnt = pPntCol.Point(j)

                    If pPnt.IsEmpty = False Then
                        If IsNumeric(pPnt.Z) = True Then
                            pNewPnt = New Point
                            pPolyLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPnt, False, pNewPnt, dPerpendicularDistancefromPnt, dDist, bLeft)
                            pNewPnt.X = dAccumulLen + dPerpendicularDistancefromPnt
                            pNewPnt.Y = pPnt.Z
                            cLZPoints.AddPoint(pNewPnt)

                            ' A clone is stored so cXYPoints shares no point objects with the
                            ' input lines.
                            pClonePnt = pPnt
                            cXYPoints.AddPoint(pClonePnt.Clone)

                        End If
                    End If
                Next

                dAccumulLen = dAccumulLen + pPolyLine.Length
            Next
            ' With bFrom2To False, distances are measured from the far end: X becomes the total
            ' length minus X. Example: with a total of 250, X 40 becomes 210. The two locally
            ' created polylines are reversed first; when they are the outputs, this puts points in
            ' ascending order of the new X, while collections supplied by the caller are not
            ' reversed.
            If (bFrom2To = False) Then
                pcXYPLY.ReverseOrientation()
                pAccumulLenPLY.ReverseOrientation()
                Dim dLength As Double = dAccumulLen
                Dim tmpPnts As IPointCollection = New PolylineClass
                Dim pPntTmp As ESRI.ArcGIS.Geometry.IPoint
                For i = 0 To cLZPoints.PointCount - 1
                    pPnt = cLZPoints.Point(i)
                    pPntTmp = New ESRI.ArcGIS.Geometry.Point()
                    pPntTmp.X = dLength - pPnt.X
                    pPntTmp.Y = pPnt.Y

                    tmpPnts.AddPoint(pPntTmp)
                Next
                ' cLZPoints is replaced by a new collection, so a collection the caller passed in
                ' keeps the unmapped points.
                cLZPoints = tmpPnts
            End If

            ' Debug bit 4 draws the first XY point on the map, which needs at least one point in
            ' cXYPoints.
            If (ApConfigBasic.ProgDebugLevel() And 4) = 4 Then
                Dim pPntTmp As esriSystem.IClone
                pPnt = cXYPoints.Point(0)
                pPntTmp = CType(cXYPoints.Point(0), esriSystem.IClone)
                pPnt = pPntTmp.Clone()
                ApConfigWork.pApProgMgr.pUtils.AddGraphicPoint(pPnt, ApConfigWork.apProgMgr.pMap, 7, _
                  New ESRI.ArcGIS.Display.RgbColor() With {.Blue = 10, .Green = 240, .Red = 10}, esriSimpleMarkerStyle.esriSMSCircle, "pnt", False)
            End If
            ' Success returns the vertex count; failure returns its negative, so a failure before
            ' any vertex is counted returns 0, the same as empty input.
            lRes = lCount
        Catch ex As Exception
            Write2Log("GetLengthPoints: " & ex.ToString)
            lRes = -lCount
        Finally
            Write2Log("GetLengthPoints: nPoints=" & lCount, True, lStartTick)
        End Try
        Return lRes
    End Function

    '''<summary> Get the unit name as string.
    ''' Under normal circumstances, this method returns a unit name. Exceptions are logged 
    ''' and an empty string is returned in that case. 
    '''</summary> 
    '''<param name="intMapUnits">The esriUnits value for the current measurement units used by the map. </param> 
    ''' <param name="bAbbreviated">True to return the abbreviated unit name (e.g. "m", "ft"); otherwise False to return the full unit name.</param>
    Public Shared Function GetMapUnitsName(ByVal intMapUnits As esriSystem.esriUnits, Optional ByVal bAbbreviated As Boolean = False) As String
        Dim lStartTick As Long
        lStartTick = System.DateTime.Now.Ticks
        ' Units not listed in either Select return this empty string, the same as on an exception.
        Dim sMapUnits As String = ""

        Try
            If bAbbreviated = False Then
                Select Case intMapUnits
                    Case esriUnits.esriUnknownUnits
                        sMapUnits = "UnknownUnits"
                    Case esriUnits.esriInches
                        sMapUnits = "Inches"
                    Case esriUnits.esriPoints
                        sMapUnits = "Points"
                    Case esriUnits.esriFeet
                        sMapUnits = "Feet"
                    Case esriUnits.esriYards
                        sMapUnits = "Yards"
                    Case esriUnits.esriMiles
                        sMapUnits = "Miles"
                    Case esriUnits.esriNauticalMiles
                        sMapUnits = "NauticalMiles"
                    Case esriUnits.esriMillimeters
                        sMapUnits = "Millimeters"
                    Case esriUnits.esriCentimeters
                        sMapUnits = "Centimeters"
                    Case esriUnits.esriMeters
                        sMapUnits = "Meters"
                    Case esriUnits.esriKilometers
                        sMapUnits = "Kilometers"
                    Case esriUnits.esriDecimalDegrees
                        sMapUnits = "DecimalDegrees"
                    Case esriUnits.esriDecimeters
                        sMapUnits = "Decimeters"
                End Select
            Else
                ' Three names stay unabbreviated here: "UnknownUnits", "points" and
                ' "NauticalMiles".
                Select Case intMapUnits
                    Case esriUnits.esriUnknownUnits
                        sMapUnits = "UnknownUnits"
                    Case esriUnits.esriInches
                        sMapUnits = "in"
                    Case esriUnits.esriPoints
                        sMapUnits = "points"
                    Case esriUnits.esriFeet
                        sMapUnits = "ft"
                    Case esriUnits.esriYards
                        sMapUnits = "yd"
                    Case esriUnits.esriMiles
                        sMapUnits = "mi"
                    Case esriUnits.esriNauticalMiles
                        sMapUnits = "NauticalMiles"
                    Case esriUnits.esriMillimeters
                        sMapUnits = "mm"
                    Case esriUnits.esriCentimeters
                        sMapUnits = "cm"
                    Case esriUnits.esriMeters
                        sMapUnits = "m"
                    Case esriUnits.esriKilometers
                        sMapUnits = "km"
                    Case esriUnits.esriDecimalDegrees
                        sMapUnits = "dd"
                    Case esriUnits.esriDecimeters
                        sMapUnits = "dm"
                End Select

            End If

        Catch ex As Exception
            sMapUnits = ""
            write2Log("GetMapUnitsName: " & ex.ToString(), True)
        End Try

        Return sMapUnits
    End Function


    '''<summary>
    ''' Traces the features connected through the next-down ID field (downstream or upstream)
    ''' and adds them with their shapes to the hash tables in tracing order.
    '''</summary>
    '''<returns></returns>
    '''<remarks></remarks>
    Public Shared Function TracingViaNextDownID(ByVal pProgMgr As ApProgworkMgr, ByVal pFeature As IFeature, ByVal htFeatures As Hashtable, ByVal htRivers2D As Hashtable, ByVal fcRiver As IFeatureClass, ByRef nRiverOrder As Integer, _
    Optional ByVal NextDownIDFld As String = "NEXTDOWNID", Optional ByVal KeyIDFld As String = "HYDROID", _
   Optional ByVal bTracingDown As Boolean = True, Optional ByVal bShowGraphics As Boolean = False) As Boolean

        Dim lStartTick As Long
        lStartTick = System.DateTime.Now.Ticks
        Dim pNextFeatureCursor As IFeatureCursor = Nothing
        Try

            Dim pNextFeature As IFeature
            Dim pQFilter As IQueryFilter
            Dim lWhereClause As String
            Dim lDAHkeyValue As Integer
            Dim sWhereClause, sNextID As String
            Dim bResult As Boolean

            ' Downstream, the next features are those whose key field equals this feature's
            ' next-down value; upstream, they are those whose next-down field holds this feature's
            ' key. Both values are cast to Integer and joined into the where clause as a number.
            If bTracingDown = True Then
                lDAHkeyValue = CType(pProgMgr.pUtils.GetValue(pFeature, NextDownIDFld), Integer)
                sWhereClause = KeyIDFld & "=" & lDAHkeyValue
            Else
                lDAHkeyValue = CType(pProgMgr.pUtils.GetValue(pFeature, KeyIDFld), Integer)
                sWhereClause = NextDownIDFld & "=" & lDAHkeyValue
            End If

            pQFilter = New QueryFilter

            pQFilter.WhereClause = sWhereClause
            ' A non-recycling cursor (False) gives a separate feature object per row, which
            ' matters because every feature is kept in htFeatures.
            pNextFeatureCursor = fcRiver.Search(pQFilter, False)
            pNextFeature = pNextFeatureCursor.NextFeature
            ' nRiverOrder is ByRef and shared by all recursion levels, and each call adds one
            ' before reading. Keys therefore run consecutively in depth-first order from the
            ' caller's value plus 1, and on return nRiverOrder is one past the last key used.
            ' Example: starting at 0 on a chain F1 then F2 gives F1 at 1, F2 at 2 and nRiverOrder
            ' 3.
            nRiverOrder = nRiverOrder + 1
            While Not pNextFeature Is Nothing
                ' When the query returns several features, such as two upstream branches, each one
                ' is stored and fully traced before the next is read.
                htFeatures.Add(nRiverOrder, pNextFeature)
                htRivers2D.Add(nRiverOrder, pNextFeature.Shape)
                If bShowGraphics = True Then
                    pProgMgr.pUtils.AddGraphicLine(CType(pNextFeature.ShapeCopy, ICurve), pProgMgr.pMap, 2, Nothing, 0, "tr")
                End If
                ' A failure at any depth returns False at once; entries already added stay in both
                ' tables.
                bResult = TracingViaNextDownID(pProgMgr, pNextFeature, htFeatures, htRivers2D, fcRiver, nRiverOrder, NextDownIDFld, KeyIDFld, bTracingDown, bShowGraphics)
                If bResult = False Then
                    Return False
                End If
                pNextFeature = pNextFeatureCursor.NextFeature
            End While

            Return True
        Catch ex As Exception
            Write2Log("TracingViaNextDownID: " & ex.ToString, True, lStartTick)
            Return False
        Finally
            ' Each recursion level releases its own cursor here, including after an early return.
            If Not pNextFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pNextFeatureCursor)
                pNextFeatureCursor = Nothing
            End If
        End Try


    End Function

    '''<summary>
    ''' given a color, returns the RBG code in format string as:
    '''[R, G, B] and each value should be values between 0 and 255
    '''</summary>
    '''<param name="c">The color to be converted to RBG string</param>
    '''<remarks>
    '''<see cref="System.Drawing.Color"></see></remarks>
    Public Shared Function Color2RGBString(ByVal c As System.Drawing.Color) As String
        Dim s As String = String.Empty
        Try
            ' Produces comma-separated values with no brackets or spaces; for example, pure red
            ' gives "255,0,0".
            s = c.R.ToString + "," + c.G.ToString + "," + c.B.ToString
        Catch ex As Exception

        End Try
        Return s
    End Function

    '''<summary>
    ''' Returns the points resulting from the intersection of the polygon with the polyline.
    ''' </summary>
    '''<param name= "pPolygon"></param>
    ''' <param name= "pPolyline"></param>
    '''<returns></returns>
    Public Shared Function PolygonPolylineIntersects(ByVal pPolygon As IPolygon, ByVal pPolyline As IPolyline) As IPointCollection
        Dim pPntCol As IPointCollection
        Dim pTopoOp As ITopologicalOperator

        Dim lret As Boolean
        Try
            pTopoOp = CType(pPolygon, ESRI.ArcGIS.Geometry.ITopologicalOperator)
            ' Asking for a 0-dimensional result yields the points where the two geometries meet
            ' rather than shared line parts; any exception returns Nothing.
            pPntCol = pTopoOp.Intersect(CType(pPolyline, IGeometry), esriGeometryDimension.esriGeometry0Dimension)


        Catch ex As Exception
            pPntCol = Nothing
        End Try
        Return pPntCol
    End Function

    ''' <summary>
    ''' Returns the intersection of two polylines: the crossing points, 
    ''' or the overlapping parts when there are no crossing points.
    ''' </summary>
    ''' <param name="pPolyline"></param>
    ''' <param name="pPolyline2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PolylineIntersects(ByVal pPolyline As IPolyline, ByVal pPolyline2 As IPolyline) As IPointCollection
        Dim pPntCol As IPointCollection
        Dim pTopoOp As ITopologicalOperator

        Dim lret As Boolean
        Try
            pTopoOp = CType(pPolyline, _
                                ESRI.ArcGIS.Geometry.ITopologicalOperator)
            ' Crossing points are tried first.
            pPntCol = pTopoOp.Intersect(CType(pPolyline2, _
                            IGeometry), esriGeometryDimension.esriGeometry0Dimension)


        Catch ex As Exception
            pPntCol = Nothing
        End Try

        ' When there are no crossing points, the 1-dimensional result (the overlapping parts) is
        ' requested and returned as a polyline seen through IPointCollection, so callers must
        ' check which geometry type they received; Nothing means both attempts failed.
        If pPntCol Is Nothing OrElse pPntCol.PointCount = 0 Then
            Try
                pTopoOp = CType(pPolyline, _
                                    ESRI.ArcGIS.Geometry.ITopologicalOperator)
                pPntCol = CType(pTopoOp.Intersect(CType(pPolyline2, _
                                    IGeometry), esriGeometryDimension.esriGeometry1Dimension), IPolyline)

            Catch ex As Exception
                pPntCol = Nothing
            End Try
        End If

        Return pPntCol
    End Function

    '''<summary>
    ''' Gets for each point of the lines the index (cumulative distance along the lines) 
    ''' rather than a X, Y and Z value.  
    ''' X will be the cumulative length along the input line and Y is the Z value from the feature.
    '''</summary>
    ''' <param name= "htLines3D"></param>
    '''<returns></returns>
    '''<remarks></remarks>
    Public Shared Function GetLengthPointsIndexFH(ByVal htLines3D As Hashtable, ByRef cLZPoints As IPointCollection, ByRef cXYPoints As IPointCollection) As Integer
        Dim lStartTick As Long = System.DateTime.Now.Ticks
        Dim pPolyLine As IPolyline
        Dim pNewPnt, pPntGeo, pPnt, pAccumulLenPnt As ESRI.ArcGIS.Geometry.IPoint
        Dim pAccumulLenPC, pPntCol As ESRI.ArcGIS.Geometry.IPointCollection
        Dim pClonePnt As ESRI.ArcGIS.esriSystem.IClone
        Dim dAccumulLen As Double = 0
        Dim lCount As Integer = 0
        Dim lNumPnts, k As Integer
        Dim dDist, dPerpendicularDistance As Double
        Dim bLeft As Boolean
        Dim lRes As Integer
        Try
            ' Works like GetLengthPointsIndex with the order always kept: there is no reversal by
            ' direction and no debug drawing. Each X is the summed length of earlier lines plus
            ' the distance along the current line, and Y is the vertex Z.
            If cLZPoints Is Nothing Then cLZPoints = New ESRI.ArcGIS.Geometry.PolylineClass()
            If cXYPoints Is Nothing Then cXYPoints = New ESRI.ArcGIS.Geometry.PolylineClass()
            dAccumulLen = 0
            For i = 0 To htLines3D.Count - 1
                ' Line must be traced downstream  -> Polarity = 1
                ' Lines with NodalFunction element 
                ' Gets calculated downstream and upstream Area. 
                pPolyLine = CType(htLines3D.Item(i), IPolyline)
                pPntCol = CType(pPolyLine, IPointCollection)
                lNumPnts = pPntCol.PointCount
                lCount = lCount + lNumPnts
                For j = 0 To lNumPnts - 1
                    pPnt = pPntCol.Point(j)
                    If pPnt.IsEmpty = False Then
                        If IsNumeric(pPnt.Z) = True Then
                            pNewPnt = New Point
                            pPolyLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPnt, False, pNewPnt, dPerpendicularDistance, dDist, bLeft)

                            pNewPnt.X = dAccumulLen + dPerpendicularDistance
                            pNewPnt.Y = pPnt.Z
                            cLZPoints.AddPoint(pNewPnt)

                            pClonePnt = pPnt
                            cXYPoints.AddPoint(pClonePnt.Clone)

                        End If
                    End If
                Next
                dAccumulLen = dAccumulLen + pPolyLine.Length
            Next
            ' Returns all vertices counted, or the negative of the count reached when an exception
            ' occurs.
            lRes = lCount
        Catch ex As Exception
            Write2Log("GetLengthPoints: " & ex.ToString)
            lRes = -lCount
        Finally
            Write2Log("GetLengthPoints: nPoints=" & lCount, True, lStartTick)
        End Try
        Return lRes
    End Function

    '''<summary>
    ''' check "M" and "Z" values of a polyline feature class
    '''</summary>
    ''' <param name= "pFeatureClass"></param>
    ''' <param name= "bHasZ"></param>
    ''' <param name= "bHasM"></param>
    '''<returns>"M" and "Z" check results</returns>
    '''<remarks></remarks>
    Public Shared Function CheckFeatureClassZM(ByVal pFeatureClass As IFeatureClass, ByRef bHasZ As Boolean, ByRef bHasM As Boolean) As Boolean
        Dim sField As String = pFeatureClass.ShapeFieldName
        Dim pFields As IFields = pFeatureClass.Fields
        ' If the shape field is not found, both ByRef flags keep the values the caller passed, and
        ' the return is the caller's own bHasZ.
        Dim iField As Integer = pFields.FindField(sField)
        If iField >= 0 Then
            Dim pGeometryDef As IGeometryDef = pFields.Field(iField).GeometryDef
            bHasM = pGeometryDef.HasM
            bHasZ = pGeometryDef.HasZ
        End If
        ' The return repeats bHasZ; bHasM is available only through its ByRef argument.
        Return bHasZ
    End Function


    ''' <summary>
    ''' Sets Z value to a line with poitns stored in at a grid cell (Random point interpolation)
    ''' Point locations are stored as Z values in a surface (GRID point format)
    ''' SetVertexZWithGrid 
    ''' </summary>
    ''' <param name="pRaster"></param>
    ''' <param name="lPoints"></param>
    ''' <returns></returns>
    ''' <remarks> Better version: RasterGetZValues </remarks>
    Public Shared Function RasterSetZValue(ByRef pRaster As IRaster, ByVal lPoints As List(Of IPoint), ByRef sMsg As String, Optional ByVal BlockWidth As Integer = 256, Optional ByVal BlockHeight As Integer = 256) As Boolean
        Dim pPoint As IPoint
        Dim pRasterCursor As IRasterCursor = Nothing
        Dim pPixelBlock As IPixelBlock3
        Dim pRasterProps As IRasterProps
        Dim dExtXMin As Double
        Dim dExtYMax As Double
        Dim pCellSize As Double
        Dim lNCol As Long
        Dim lNRow As Long
        Dim pRasterEdit As IRasterEdit
        Dim pArray As System.Array
        Dim pPnt As IPnt
        Dim i As Integer = 0
        Dim jDirection As Integer = i
        Dim iCol, jRow As Integer
        Dim bSet As Boolean
        Dim pPointCol As IPointCollection
        Dim iFor, jFor As Integer
        Dim lStartTick As Long = System.DateTime.Now.Ticks
        Dim bRet As Boolean
        ' Holds a key for each point location already written, with capacity for every input
        ' point.
        Dim lSetPoints As List(Of String) = New List(Of String)(lPoints.Count)
        Try

            pRasterProps = pRaster
            dExtXMin = pRasterProps.Extent.XMin
            dExtYMax = pRasterProps.Extent.YMax
            ' Uses the mean of the X and Y cell sizes, so non-square cells are treated as square
            ' when points are mapped to cells.
            pCellSize = (pRasterProps.MeanCellSize.X + pRasterProps.MeanCellSize.Y) / 2.0#

            Dim pBlock As IPnt = New Pnt()
            ' The cursor walks the raster in blocks of BlockWidth by BlockHeight cells; the index
            ' arithmetic below relies on each block starting at a multiple of these sizes.
            pBlock.SetCoords(BlockWidth, BlockHeight)
            'create a reader cursor and tie it to a constant block ' '
            pRasterCursor = CType(pRaster, IRaster2).CreateCursorEx(pBlock)

            pRasterEdit = pRaster
            Dim iFXBlock, iFYBlock As Integer
            Dim dXLLCorner, dYUCorner As Double
            Dim sPntSet As String

            ' Every point is tested against every block; a point is written in the block that
            ' contains its cell and skipped in all others.
            Do
                dXLLCorner = pRasterCursor.TopLeft.X
                dYUCorner = pRasterCursor.TopLeft.Y

                pPixelBlock = pRasterCursor.PixelBlock
                lNCol = pPixelBlock.Width
                lNRow = pPixelBlock.Height
                ' Called on each block before its values are changed and written back.
                pPixelBlock.Mask(255)

                ' TopLeft is the block's corner in pixel coordinates, so dividing by the block
                ' size gives the block's column and row index.
                iFXBlock = CInt(Fix(System.Math.Abs(dXLLCorner / BlockWidth)))
                iFYBlock = CInt(Fix(System.Math.Abs(dYUCorner / BlockHeight)))

                ' Only band i, which is 0, is read and written.
                pArray = pPixelBlock.PixelData(i)
                For Each pPoint In lPoints

                    ' Points are keyed by X and Y formatted to three decimals; once a point is
                    ' written, later points with the same key are skipped, so the first one wins.
                    sPntSet = Format(pPoint.X, "0.000") & Format(pPoint.Y, "0.000")
                    If lSetPoints.Contains(sPntSet) = False Then
                        ' The global column is counted from the raster's left edge and the row
                        ' from its top edge. Example: XMin 1000, YMax 5000, cell 10 and point
                        ' (3565, 2450) give column 256 and row 255. With 256-cell blocks, that
                        ' point lies in block column 1 at local column 0, and in block row 0 at
                        ' local row 255.
                        iFor = CInt(Fix(Math.Abs((pPoint.X - dExtXMin) / pCellSize)))
                        jFor = CInt(Fix(Math.Abs((pPoint.Y - dExtYMax) / pCellSize)))


                        iCol = iFor - iFXBlock * BlockWidth
                        jRow = jFor - iFYBlock * BlockHeight

                        If jRow >= 0 Then
                            If jRow < lNRow Then
                                If iCol >= 0 Then
                                    If iCol < lNCol Then
                                        Try
                                            ' The pixel array is indexed column first, then row.
                                            pArray(iCol, jRow) = pPoint.Z
                                            lSetPoints.Add(sPntSet)
                                            Try
                                                apProgMgr.SetMsg("Updating GridIndex i,j=" & iFor & ", " & jFor & " BlockIndex ii,jj=" & iCol & "," & jRow & " Z=" & pPoint.Z & ", " & lSetPoints.Count & " dt=" & GetDSMsg(lStartTick))
                                            Catch ex As Exception

                                            End Try

                                        Catch ex As Exception
                                            ApConfigBasic.write2Log("RasterSetZValue,-777 " & ex.Message)
                                        End Try
                                    End If
                                End If
                            End If
                        End If
                    End If

                Next

                'put the pixels back '
                pPixelBlock.PixelData(i) = pArray

                pPnt = pRasterCursor.TopLeft
                ' The array is written back at the same block position through IRasterEdit; blocks
                ' that received no points are written back too.
                pRasterEdit.Write(pPnt, pPixelBlock)
            Loop While pRasterCursor.Next = True
            ' Debug bit 4 saves the edited raster as a permanent grid under a unique name in the
            ' temp path and adds it to the map.
            If (ApConfigBasic.ProgDebugLevel() And 4) = 4 Then
                Dim sOutFileName, sPath As String
                Dim sExt As String = ""
                sPath = apProgMgr.pUtils.pUtilsSup.ReturnTempPath
                sOutFileName = GetUniqueDirName(sPath, "REV", sExt)

                apProgMgr.pUtils.MakePermanentGrid(pRaster, sPath, sOutFileName)
                apProgMgr.pUtils.AddRasterLayer(apProgMgr.pApp, pRaster, sOutFileName)
            End If

            bRet = True
        Catch ex As Exception
            ApConfigBasic.write2Log("RasterSetZValue,-792 " & ex.Message, False)
            bRet = False
        Finally
            ' Only the cursor and the last pixel block are released here.
            If Not pRasterCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterCursor)
                pRasterCursor = Nothing
            End If
            If Not pPixelBlock Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pPixelBlock)
                pPixelBlock = Nothing
            End If
            ' Logs how many distinct point locations were written against the number of input
            ' points.
            ApConfigBasic.write2Log("RasterSetZValue nPoints=" & lPoints.Count & " nValues Set=" & lSetPoints.Count & " values set.", False, lStartTick)
        End Try
        Return bRet

    End Function


    ''' <summary>
    ''' Get elevation values for location points and insert points between input line vertex
    ''' GridIndex is another faster version (Second color interpolation based on grid (point) locations)
    ''' </summary>
    ''' <param name="pRaster"></param>
    ''' <param name="lPointCol">input points</param>
    ''' <param name="lPoint3DOuts">output points</param>
    ''' <param name="sMsg"></param>
    ''' <param name="BlockWidth"></param>
    ''' <param name="BlockHeight"></param>
    ''' <param name="zscale">has Z handled zscale can be ignored; M handled zscale should be used</param>
    ''' <param name="bInsertPoints"></param>
    ''' <param name="MaxInsertPoints"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RasterGetZValues(ByRef pRaster As IRaster, _
                                            ByVal lPointCol As IPointCollection, _
                                            ByRef lPoint3DOuts As IPointCollection, _
                                            ByRef sMsg As String, _
                                            Optional ByVal BlockWidth As Integer = 1024, _
                                            Optional ByVal BlockHeight As Integer = 1024, _
                                            Optional ByVal zScale As Double = -1, _
                                            Optional ByVal bInsertPoints As Boolean = False, _
                                            Optional ByVal MaxInsertPoints As Integer = 100) As Boolean

        Dim pLinePnt As IPoint
        Dim pPnt3D As IPoint
        Dim pNewPnt As IPoint
        Dim pRasterCursor As IRasterCursor = Nothing
        Dim pPixelBlock As IPixelBlock3
        Dim pRasterProps As IRasterProps
        Dim dExtXMin As Double
        Dim dExtYMin As Double
        Dim dExtXMax As Double

        Dim dExtYMax As Double
        Dim pCellSize As Double
        Dim lNCol As Long
        Dim lNRow As Long
        Dim pRasterEdit As IRasterEdit
        Dim pArray As System.Array
        Dim pPnt As IPnt
        Dim i As Integer = 0
        Dim jDirection As Integer = i
        Dim iCol, jRow As Integer
        Dim bSet As Boolean
        Dim pPointCol As IPointCollection
        Dim iFor, jFor As Integer
        Dim bRet As Boolean
        Dim k As Integer = 0
        pRasterProps = pRaster
        dExtXMin = pRasterProps.Extent.XMin
        dExtYMin = pRasterProps.Extent.YMin
        dExtYMax = pRasterProps.Extent.YMax
        dExtXMax = pRasterProps.Extent.XMax
        ' The mean of the X and Y cell sizes, as in RasterSetZValue, is used both for cell lookup
        ' and for densifying.
        pCellSize = (pRasterProps.MeanCellSize.X + pRasterProps.MeanCellSize.Y) / 2.0#

        Dim i1 As Integer
        Dim j1 As Integer
        Dim dInsertDis As Double
        Dim nInsertPoints As Integer
        Dim dXY As Double
        Dim ij As Integer
        Dim pLine As IPolyline

        ' lPointCol must be a polyline, since its envelope is read through IPolyline.
        Dim pExt As IEnvelope = CType(lPointCol, IPolyline).Envelope
        Dim iMinX As Integer
        Dim iMinY As Integer
        Dim iMaxX As Integer
        Dim iMaxY As Integer
        ' Converts the input envelope into pixel column and row indices; rows count down from the
        ' raster's top, so the envelope's YMax gives the smaller row iMinY and YMin gives the
        ' larger row iMaxY.
        iMinX = CInt(Fix(System.Math.Abs((pExt.XMin - dExtXMin) / pCellSize)))
        iMinY = CInt(Fix(Math.Abs((pExt.YMax - dExtYMax) / pCellSize)))
        iMaxX = CInt(Fix(System.Math.Abs((pExt.XMax - dExtXMin) / pCellSize)))
        iMaxY = CInt(Fix(Math.Abs((pExt.YMin - dExtYMax) / pCellSize)))
        ' The input envelope is always drawn on the map.
        ApConfigWork.pApProgMgr.pUtils.AddGraphicExtent(pExt, ApConfigWork.pApProgMgr.pMap)
        ' lPoint3DOuts is filled in place; if the caller passes an existing polyline, new points
        ' are appended after its current ones.
        If lPoint3DOuts Is Nothing Then
            pLine = New Polyline
            CType(pLine, IZAware).ZAware = True
            lPoint3DOuts = pLine
        Else
            pLine = CType(lPoint3DOuts, IPolyline)
            CType(pLine, IZAware).ZAware = True
        End If

        If zScale < 0 Then
            bRet = GetDatasetZFactor(CType(pRaster, IGeoDataset), zScale)
            If bRet = False Then
                zScale = 1
            End If
        End If


        ' nLpts is the last index here, not the count; it is reset to the output count after
        ' densifying.
        Dim nLpts As Integer = lPointCol.PointCount - 1

        dInsertDis = pCellSize
        Dim dDist As Double = 0
        Dim nInsertPoint As Integer = 0
        ' The first pass builds the output geometry. Each input vertex is copied with its X, Y and
        ' spatial reference. When bInsertPoints is True, extra points are added toward the next
        ' vertex with the same spacing and MaxInsertPoints rules as Get3DPolylinesIndex. No Z
        ' values are read yet.
        For i = 0 To nLpts
            pLinePnt = lPointCol.Point(i)
            pPnt3D = New Point

            pPnt3D.X = pLinePnt.X
            pPnt3D.Y = pLinePnt.Y
            pPnt3D.SpatialReference = pLinePnt.SpatialReference
            CType(pPnt3D, IZAware).ZAware = True

            Dim _CellSize As Double = pCellSize
            lPoint3DOuts.AddPoint(pPnt3D)
            If bInsertPoints = True Then
                If i <> nLpts Then
                    _CellSize = pCellSize
                    pNewPnt = lPointCol.Point(i + 1)
                    dDist = Math.Sqrt((pNewPnt.X - pLinePnt.X) * (pNewPnt.X - pLinePnt.X) + (pNewPnt.Y - pLinePnt.Y) * (pNewPnt.Y - pLinePnt.Y))
                    If dDist > _CellSize Then
                        nInsertPoint = CInt(dDist / _CellSize)
                        If MaxInsertPoints > 1 Then
                            If nInsertPoint > MaxInsertPoints Then
                                _CellSize = dDist / MaxInsertPoints
                                nInsertPoint = MaxInsertPoints
                            End If
                        End If
                        If nInsertPoint > 1 Then
                            ' pLine is reused as a scratch two-point line here; lPoint3DOuts still
                            ' refers to the output polyline set above.
                            pLine = New Polyline
                            pLine.SpatialReference = pLinePnt.SpatialReference
                            pPointCol = pLine
                            With pPointCol
                                .AddPoint(pLinePnt)
                                .AddPoint(pNewPnt)
                            End With

                            For j1 = 1 To nInsertPoint - 1
                                pNewPnt = New Point
                                pLine.QueryPoint(esriSegmentExtension.esriNoExtension, j1 * _CellSize, False, pNewPnt)
                                If Not pNewPnt.IsEmpty Then
                                    pPnt3D = New Point
                                    CType(pPnt3D, IZAware).ZAware = True
                                    pPnt3D.X = pNewPnt.X
                                    pPnt3D.Y = pNewPnt.Y
                                    lPoint3DOuts.AddPoint(pPnt3D)

                                End If

                            Next

                        End If

                    End If

                End If
            End If
        Next


        nLpts = lPoint3DOuts.PointCount
        Dim lStartTick1 As Long = System.DateTime.Now.Ticks
        ' lSetPoints holds the indices of output points that already have Z; dict caches the value
        ' read for each "column,row" cell key, so points sharing a cell reuse it.
        Dim lSetPoints As List(Of Integer) = New List(Of Integer)()
        Dim bAllDone As Boolean = False
        Dim nTotalPoints As Integer = lPoint3DOuts.PointCount
        Dim dict As Dictionary(Of String, Double) = New Dictionary(Of String, Double)()
        Try

            Dim pBlock As IPnt = New Pnt()

            pBlock.SetCoords(BlockWidth, BlockHeight)
            'create a reader cursor and tie it to a constant block ' '
            pRasterCursor = CType(pRaster, IRaster2).CreateCursorEx(pBlock)
            pRasterEdit = pRaster

            Dim iFXBlock, iFYBlock As Integer
            Dim dXLLCorner, dYUCorner As Double
            Dim k1 As String
            Dim bI, bJ As Integer
            Dim lIndex As List(Of Integer)
            Dim bFound As Boolean
            Dim j As Integer
            bI = 0
            ' The second pass walks the raster block by block and reads values only in blocks
            ' whose pixel rectangle overlaps the pixel box of the input envelope.
            Do
                bI = bI + 1
                dXLLCorner = pRasterCursor.TopLeft.X
                dYUCorner = pRasterCursor.TopLeft.Y
                pPixelBlock = pRasterCursor.PixelBlock

                ' Both rectangles are in pixel column and row units: the block runs from its
                ' TopLeft plus the block size, and the line box from iMinX, iMinY to iMaxX, iMaxY.
                If RectOverlap(dXLLCorner, dYUCorner, dXLLCorner + BlockWidth, dYUCorner + BlockHeight, iMinX, iMinY, iMaxX, iMaxY) = True Then

                    lNCol = pPixelBlock.Width
                    lNRow = pPixelBlock.Height

                    pPixelBlock.Mask(255)

                    ' Block indices come from the TopLeft pixel position, as in RasterSetZValue.
                    iFXBlock = CInt(Fix(System.Math.Abs(dXLLCorner / BlockWidth)))
                    iFYBlock = CInt(Fix(System.Math.Abs(dYUCorner / BlockHeight)))

                    ' Reads band k, which is 0.
                    pArray = pPixelBlock.PixelData(k)

                    j = 0
                    For j = 0 To lPoint3DOuts.PointCount - 1
                        pPnt3D = lPoint3DOuts.Point(j)

                        iFor = CInt(Fix(System.Math.Abs((pPnt3D.X - dExtXMin) / pCellSize)))
                        jFor = CInt(Fix(Math.Abs((pPnt3D.Y - dExtYMax) / pCellSize)))
                        ' Points already set are skipped. A point whose cell is cached takes the
                        ' cached value at once, even when that cell lies outside the current
                        ' block. Other points are read only when their local index falls inside
                        ' this block; otherwise they are retried in later blocks.
                        If lSetPoints.Contains(j) = False Then
                            ' Str gives a leading space for non-negative numbers, so column 12 and
                            ' row 7 give the key " 12, 7".
                            k1 = Str(iFor) & "," & Str(jFor)
                            bFound = dict.ContainsKey(k1)
                            If bFound = False Then

                                i1 = iFor - iFXBlock * BlockWidth
                                j1 = jFor - iFYBlock * BlockHeight
                                If j1 >= 0 Then
                                    If j1 < lNRow Then
                                        If i1 >= 0 Then
                                            If i1 < lNCol Then
                                                Try
                                                    ' The Z is the raw pixel value; zScale is not
                                                    ' applied to it here.
                                                    pPnt3D.Z = CDbl(pArray.GetValue(i1, j1))
                                                    dict.Add(k1, pPnt3D.Z)
                                                    lPoint3DOuts.UpdatePoint(j, pPnt3D)

                                                    lSetPoints.Add(j)
                                                    Try
                                                        apProgMgr.SetMsg("Reading GridIndex i,j=" & iFor & ", " & jFor & " BlockIndex ii,jj=" & i1 & "," & j1 & " Z=" & pPnt3D.Z & ", " & dict.Count & " dt=" & GetDSMsg(lStartTick1))
                                                    Catch ex As Exception

                                                    End Try
                                                Catch ex As Exception
                                                    ApConfigBasic.write2Log("RasterSetZValue,-777 " & ex.Message)
                                                End Try
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                pPnt3D.Z = dict.Item(k1)
                                lPoint3DOuts.UpdatePoint(j, pPnt3D)

                                lSetPoints.Add(j)
                            End If
                        End If
                    Next
                    ' Stops as soon as every output point has a Z; otherwise the loop ends with
                    ' the cursor, and points outside the raster keep no value.
                    If lSetPoints.Count = nTotalPoints Then
                        bAllDone = True
                        Exit Do
                    End If
                End If
            Loop While pRasterCursor.Next = True
            bRet = True
            Return bRet
        Catch ex As Exception
            ' Errors are shown in a message box rather than logged, and False is returned.
            MsgBox("RasterSetZValue,-792 " & ex.ToString)
            Return False
        Finally
            If Not pRasterCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterCursor)
                pRasterCursor = Nothing
            End If
            If Not pPixelBlock Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pPixelBlock)
                pPixelBlock = Nothing
            End If
            ' dict.Count is the number of distinct cells read, which can be less than the number
            ' of points set.
            s = "RasterGetZValue nPoints=" & nLpts & " nValues Set=" & dict.Count & " values get. dt=" & GetDSMsg(lStartTick1)
            s = s & vbCrLf & " bAllDone=" & bAllDone
            pApProgMgr.SetMsg(s)
            ApConfigBasic.write2Log(s, False, lStartTick1)
        End Try

    End Function

    Public Shared Function GetPointIJ(ByVal dXMin As Double, ByVal dYMin As Double, ByVal pPoint As IPoint, ByVal dCellSize As Double, _
    ByRef i As Integer, ByRef j As Integer, ByRef exMessage As String, Optional ByVal bAbs As Boolean = True) As String


        Try

            ' With bAbs True, offsets are taken as absolute values, so a row can be counted
            ' downward from a top edge passed as dYMin. Example: X 1025 from XMin 1000 with cell
            ' 10 gives i = 2.
            If bAbs = True Then

                i = CType(Fix(System.Math.Abs((pPoint.X - dXMin) / dCellSize)), Integer)

                j = CType(Fix(System.Math.Abs((pPoint.Y - dYMin) / dCellSize)), Integer)
            Else

                ' Without Abs, Fix truncates toward zero, so offsets between -1 and 1 cell both
                ' give index 0, and points further left or below give negative indices.
                i = CType(Fix(((pPoint.X - dXMin) / dCellSize)), Integer)

                j = CType(Fix(((pPoint.Y - dYMin) / dCellSize)), Integer)
            End If
        Catch ex As Exception
            ' On an exception, i and j keep their incoming values, and the key built from them is
            ' still returned.
            exMessage = ex.ToString

        End Try
        ' Uses the same key format as RasterGetZValues, with Str adding a leading space to
        ' non-negative numbers.
        Return Str(i) & "," & Str(j)

    End Function

    Public Shared Function PointInRect(ByVal x As Double, ByVal y As Double, ByVal pExt As IEnvelope) As Boolean
        ' Bounds are inclusive, so a point on an edge or corner counts as inside.
        Return x >= pExt.XMin AndAlso x <= pExt.XMax AndAlso y >= pExt.YMin AndAlso y <= pExt.YMax
    End Function

    Public Shared Function PointInRect(ByVal x As Double, ByVal y As Double, ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double) As Boolean
        ' The same inclusive test, with the bounds given as separate values.
        Return x >= XMin AndAlso x <= XMax AndAlso y >= YMin AndAlso y <= YMax
    End Function

    Public Shared Function RectOverlap(ByVal xxMin As Double, ByVal yyMin As Double, ByVal xxMax As Double, ByVal yyMax As Double, ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double) As Boolean
        Dim bRst As Boolean = False
        ' First checks whether any corner of the first rectangle lies in the second.
        bRst = PointInRect(xxMin, yyMin, XMin, YMin, XMax, YMax)
        If Not bRst Then bRst = PointInRect(xxMin, yyMax, XMin, YMin, XMax, YMax)
        If Not bRst Then bRst = PointInRect(xxMax, yyMax, XMin, YMin, XMax, YMax)
        If Not bRst Then bRst = PointInRect(xxMax, yyMin, XMin, YMin, XMax, YMax)

        ' Then checks whether any corner of the second lies in the first, which catches one
        ' rectangle wholly containing the other.
        If Not bRst Then bRst = PointInRect(XMin, YMin, xxMin, yyMin, xxMax, yyMax)
        If Not bRst Then bRst = PointInRect(XMin, YMax, xxMin, yyMin, xxMax, yyMax)
        If Not bRst Then bRst = PointInRect(XMax, YMax, xxMin, yyMin, xxMax, yyMax)
        If Not bRst Then bRst = PointInRect(XMax, YMin, xxMin, yyMin, xxMax, yyMax)
        ' The interval test covers crossings where no corner of either rectangle lies in the
        ' other. Example: (0,0)-(10,2) and (4,-5)-(6,5) form a cross, so every corner test fails,
        ' but both axis intervals overlap and the result is True. Touching edges also count as
        ' overlap.
        If Not bRst Then bRst = (xxMin <= XMax AndAlso XMin <= xxMax AndAlso yyMin <= YMax AndAlso YMin <= yyMax)

        Return bRst
    End Function

#End Region

End Class
