' Implements an ArcMap tool that profiles polylines picked on the map, using a DEM raster or the Z
' values of 3D lines, and shows the result in a dockable profile window. OnCreate binds the
' application and finds the profile window. OnClick then checks the document, binds the profile
' form, resolves the DEM layer tag and checks the layers. OnMouseUp relies on the document,
' progress manager, form and active view that OnClick stored. It finds the line under the cursor,
' keeps the Shift+Click order in dRiverSelectOrder, builds the length/elevation point sets and
' passes them to the form. An exception whose message is 20000 is treated throughout as already
' handled and is not reported.
#Region "Imports"
Imports System

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Windows.Forms
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
#End Region

''' <summary>
''' The three GUID constants below feed this attribute, so ArcMap identifies the tool by ClassId;
''' changing them registers a different COM class.
''' </summary>
<ComClass(ApToolLineProfileS.ClassId, ApToolLineProfileS.InterfaceId, ApToolLineProfileS.EventsId)> _
<ProgId("ESRI.PRIREFEN.ApProfilorAH.ApToolLineProfileS")> _
Public NotInheritable Class ApToolLineProfileS
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called by regasm when the assembly is registered, so the tool appears in ArcMap's command
    ''' category.
    ''' </summary>
    <ComRegisterFunction(), System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), System.Runtime.InteropServices.ComVisibleAttribute(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' The doubled braces are String.Format escapes, so ClassId gives
    ''' "HKEY_CLASSES_ROOT\CLSID\{e39dd6a1-e4b0-44c2-8735-f848904fc7ef}", the key passed to the
    ''' ArcMap commands category registrar.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Mirrors ArcGISCategoryRegistration with the same key format, removing the class from the
    ''' ArcMap commands category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

#Region "Class Member Variables"

    Public Const ClassId As String = "e39dd6a1-e4b0-44c2-8735-f848904fc7ef"
    Public Const InterfaceId As String = "48feecd8-afe7-45bc-83ca-aa2ae42cb73e"
    Public Const EventsId As String = "d67cf013-2775-46fe-9140-df3f2b91522c"

    ''' <summary>
    ''' Name under which the tool's parameters (DEM tag, help topic) are looked up in the
    ''' configuration.
    ''' </summary>
    Private c_ToolName As String = "LineProfileToolS"
    ''' <summary>
    ''' Tag name of the DEM layer. It is filled lazily in OnClick from the "RawDEM" parameter, falls
    ''' back to "RawDEM", and is used as the layer key in FindLayers, BasicLayersOK and OnMouseUp.
    ''' </summary>
    Private k_ProfileDEM As String
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As Map
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_helpTopic As String
    Private m_progMgr As ApFramework.ApProgworkMgr
    Private m_utilsGen As ApFramework.ApUtilsGen
    Private s As String
    Private m_apLayers As ApFramework.ApLayers
    ''' <summary>
    ''' Set together by VerifyLayers only when the layer check passes, so OnMouseUp runs the layer
    ''' check again on every click until it succeeds.
    ''' </summary>
    Private bELayersOk As Boolean
    Private bAllLayersOk As Boolean
    Private m_pDockWinMgr As IDockableWindowManager
    Private m_pDockWin As IDockableWindow
    Private m_frmProfileWin As ApFormProfileWinAH
    Private m_mxDoc As IMxDocument
    Private m_mxDocument As MxDocument
    Private m_pageLayout As PageLayout

    ''' <summary>
    ''' Handler delegates that OnNewOpenDoc and OnMapsChanged attach to the document, focus map and
    ''' page layout events.
    ''' </summary>
    Private DNewDocE As IDocumentEvents_NewDocumentEventHandler
    Private DOpenDocE As IDocumentEvents_OpenDocumentEventHandler
    Private DMapsChangedE As IDocumentEvents_MapsChangedEventHandler
    Private DSelChangedE As IActiveViewEvents_SelectionChangedEventHandler
    Private DFocusMapChangedE As IActiveViewEvents_FocusMapChangedEventHandler
    ''' <summary>
    ''' Maps selection sequence (0, 1, 2, ...) to feature OID, so Shift+Clicked lines are profiled
    ''' in click order rather than selection-set order.
    ''' </summary>
    Private dRiverSelectOrder As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Passed to GetLengthPointsIndex as the direction flag; nothing shown here changes it from
    ''' False.
    ''' </summary>
    Private bFrom2To As Boolean = False
    Public Const LN_XLine As String = "XLine"
    Public Const FN_RiverID As String = "RiverID"
#End Region

#Region "Class Constructor"

    ''' <summary>
    ''' Sets the category, caption, message and cross cursor first; OnCreate replaces several of
    ''' these once ArcMap supplies the hook.
    ''' </summary>
    Public Sub New()
        Try
            'prep ArcGIS property
            m_category = "Arc Hydro Tools" 'localizable text

            m_caption = MyBase.GetType.ToString
            m_message = "River line Z profile (DEM + Point.Z for 3D lines.)" 'localizable text 
            m_toolTip = "River line Z profile (DEM + Point.Z for 3D lines." 'localizable text
            m_name = MyBase.GetType.Name 'unique id, non-localizable

            'My attributes
            m_cursor = Cursors.Cross

        Catch ex As Exception
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' ArcMap passes the application as hook, and the same object also serves as the dockable
    ''' window manager.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            m_app = CType(hook, IApplication)
            m_pDockWinMgr = CType(hook, IDockableWindowManager)

            ' This UID identifies the profile dockable window; its UserData is later cast to
            ' ApFormProfileWinAH in OnClick.
            Dim pUID As New UID
            pUID.Value = "{afd649eb-1c5d-46f9-acfa-6c6f11f27bf6}"
            m_pDockWin = m_pDockWinMgr.GetDockableWindow(pUID)

            'prep ArcGIS property

            m_category = "Arc Hydro Tools" 'localizable text

            m_caption = "Polyline Profile"  'localizable text
            m_message = "Shift+Click to select more than one line to profile." 'localizable text 
            ' Name becomes "Arc Hydro Tools_Polyline Profile", built from the category and caption
            ' set just above.
            m_name = m_category + "_" + m_caption
            m_toolTip = m_caption 'localizable text 
            ' When the framework is not loaded, only the utilities are bound and the method
            ' returns early, so the help file, cursor and bitmap are left unset.
            If ApConfig.ApFrameworkLoaded(m_app, False, MyBase.GetType.ToString) Then
                If ApConfig.XMLLoaded("ApProfilorAH.Config") = False Then
                    ApConfig.initConfig("ApProfilorAH.Config", True, "Ap", ApFramework.ApConfigBasic.ProgDebugLevel, "")
                End If
                m_utilsGen = ApConfigWork.pApProgMgr.pUtils

            Else
                m_utilsGen = ApConfigWork.pApProgMgr.pUtils

                Exit Sub
            End If

            m_helpFile = ApConfigProfilorAH.helpFileName

            'My attributes
            m_cursor = Cursors.Cross

            ' The bitmap is read from a resource embedded in this assembly, so the resource name
            ' must match the embedded .bmp.
            m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.ApProfilorAH.ApToolLineProfileS.bmp"))

            ' Calls Show with the window's current visibility, so the window keeps whatever state
            ' it already had.
            m_pDockWin.Show(m_pDockWin.IsVisible)
        Catch ex As Exception
            Trace.WriteLine(ex.ToString, MyBase.GetType.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Attaches handlers only when the document, focus map or page layout object differs by
    ''' reference from the cached one, so the same object is never hooked twice in a row.
    ''' </summary>
    Private Sub OnNewOpenDoc()
        If (Not m_mxDocument Is m_app.Document) Then
            m_mxDocument = m_app.Document
            AddHandler m_mxDocument.NewDocument, DNewDocE
            AddHandler m_mxDocument.OpenDocument, DOpenDocE
            AddHandler m_mxDocument.MapsChanged, DMapsChangedE
        End If

        If (Not m_map Is m_mxDoc.FocusMap) Then
            m_map = m_mxDoc.FocusMap
            AddHandler m_map.SelectionChanged, DSelChangedE
        End If

        If (Not m_pageLayout Is m_mxDoc.PageLayout) Then
            m_pageLayout = m_mxDoc.PageLayout
            AddHandler m_pageLayout.FocusMapChanged, DFocusMapChangedE
        End If

        OnSelectionChanged()
    End Sub

    ''' <summary>
    ''' Rehooks SelectionChanged only if the focus map object changed, then runs the selection
    ''' refresh.
    ''' </summary>
    Private Sub OnMapsChanged()
        If (Not m_map Is m_mxDoc.FocusMap) Then
            m_map = m_mxDoc.FocusMap
            AddHandler m_map.SelectionChanged, DSelChangedE
        End If

        OnSelectionChanged()
    End Sub
    Private Sub OnSelectionChanged()
    End Sub

    ''' <summary>
    ''' Occurs when this tool is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        ' Start time in ticks, used by the log calls to report elapsed time.
        Dim lTimeStrd As Long = DateTime.Now.Ticks
        Dim sMsg As String
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = CType(m_doc.FocusMap, Map)
            m_activeview = CType(m_map, IActiveView)

            ' An unsaved document aborts the click with the sentinel message 20000, which the
            ' Catch below recognises and does not report.
            If Not m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False) Then
                sMsg = 20000
                Throw New ApplicationException(sMsg)
            End If

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            m_progMgr = ApConfigWork.apProgMgr
            m_utilsGen = m_progMgr.pUtils

            ' The form is bound once from the dockable window's UserData; a failure is shown in a
            ' message box and the rest of the method still runs.
            If m_frmProfileWin Is Nothing Then
                Try
                    m_frmProfileWin = CType(m_pDockWin.UserData, ApFormProfileWinAH)
                    m_frmProfileWin.init(m_progMgr, m_doc.SearchTolerance)
                Catch ex As Exception
                    MsgBox("Error on init Dock Form 2016." + vbCrLf + ex.ToString)
                End Try
            End If
            ' The DEM tag is read only once; an empty parameter falls back to "RawDEM".
            If k_ProfileDEM = "" Then
                k_ProfileDEM = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), c_ToolName, "RawDEM", "", "")
            End If
            If k_ProfileDEM = "" Then
                k_ProfileDEM = "RawDEM"

            End If

            ' Both flags are cleared so VerifyLayers sets them afresh, and the outcome is copied
            ' to the form.
            bELayersOk = False
            bAllLayersOk = False
            VerifyLayers()
            m_frmProfileWin.bAllLayersOK = bAllLayersOk
            If m_helpTopic = "" Then
                m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""),
                    c_ToolName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.Help), "", "")
            End If
            ' With no configured help topic, the caption is used as the topic.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            ' show tools windows

            If Not m_pDockWin.IsVisible Then
                ' A hidden profile window is floated first and then shown.
                m_pDockWin.Dock(esriDockFlags.esriDockFloat)
                m_pDockWin.Show(True)
            End If
        Catch ex As Exception
            ' Only exceptions other than the 20000 sentinel are shown and logged.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then
                MsgBox(MyBase.GetType.ToString & ", " & ex.ToString,
                       MsgBoxStyle.Information, m_caption)
                ApConfig.Write2Log(MyBase.GetType.ToString & ", " & ex.ToString, True, lTimeStrd, True, "", Nothing)
            End If
        Finally
            ' Completion is logged only when the debug level includes the dbAllStartEnd bit.
            If (ApConfigBasic.ProgDebugLevel And enumDebugDbgLevel.dbAllStartEnd) <> 0 Then
                ApConfig.Write2Log(MyBase.GetType.ToString & " completed.", True, lTimeStrd, True, "", Nothing)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Drops the cached layer collection; returning True lets ArcMap switch to another tool.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        m_apLayers = Nothing
        Return True
    End Function
    ''' <summary>
    ''' Occurs when this tool is released or dragged
    ''' </summary>
    ''' <param name="Button"></param>
    ''' <param name="Shift"></param>
    ''' <param name="X"></param>
    ''' <param name="Y"></param>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        ' Restarted below before the profile is built, so the timing message covers only that
        ' step.
        Dim lTimeStart As Long = DateTime.Now.Ticks


        Dim pLineLayer As ApLayer
        Dim pLineFLayer As IFeatureLayer
        Dim pDEMraster As IRasterLayer
        Dim pf As IFeatureClass

        Dim pDict As Hashtable
        Dim pLine As IPolyline
        Dim dTol As Double

        Dim pPntsLenCur As IPointCollection
        Dim pLnsLenCur As IPointCollection
        Dim pPntsLen3Dtable As IPointCollection
        Dim pLnLen3Dtable As IPointCollection

        ' Passed as the minimum length argument of Get3DPolylinesIndex.
        Dim dMinLength As Double = -1

        Dim pfCur As IFeatureCursor = Nothing
        Dim pfRiverCandidates As IFeatureCursor = Nothing
        Dim pfByID As IFeatureCursor = Nothing

        Dim pFeat As IFeature

        Dim pappError As ApplicationException = Nothing
        Dim sMsg As String
        Dim pTmpln As IPolyline

        Dim pFeatSel As IFeatureSelection
        Dim pDict2 As Hashtable
        Dim pDictSelF As Hashtable
        Dim pCurrentFeature As IFeature

        Dim bUse3DPnts As Boolean
        Dim bUse3DPntsOnly As Boolean

        Dim pPnts3DLines As Hashtable
        Dim pLnsAll3D As Hashtable
        Dim pLnHashTable As Hashtable

        Dim key As Integer
        Dim sLnGetLenPnts As String = ""

        Dim bIsRaster As Boolean

        Dim pRasterDS As IRaster

        Try
            Dim mousecursor As IMouseCursor = New MouseCursor()
            mousecursor.SetCursor(2)
            ' Same unsaved-document sentinel as in OnClick; the Catch here also treats 20000 as
            ' handled.
            If Not m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False) Then
                sMsg = 20000
                pappError = New ApplicationException(sMsg)
                Throw pappError
            End If
            dTol = m_doc.SearchTolerance
            ' Layers are checked again until a check succeeds: 2 means the setup failed and the
            ' user is told, 1 means the sentinel case and the click ends silently, 0 carries on.
            If Not bELayersOk Then
                Dim iret As Integer = VerifyLayers()
                If iret = 2 Then
                    ApConfigBasic.ShowMsg("Layers (River, DEM) needed for river profiling are not properly setup.",
                        MsgBoxStyle.OkOnly, "", False, -1L)
                    Exit Sub
                ElseIf iret = 1 Then
                    sMsg = 20000
                    pappError = New ApplicationException(sMsg)
                    Throw pappError

                End If
            End If

            ' Layers are fetched by tag; FindLayers created the DEM entry with AllowNull, so its
            ' pLayer may be Nothing.
            pLineLayer = m_apLayers.GetApLayerByTagName("Line2Profile")
            Dim pPrjRasterLayer As ApLayer = m_apLayers.GetApLayerByTagName(k_ProfileDEM)
            Dim pXslFClayer As ApLayer = m_apLayers.GetApLayerByTagName(LN_XLine)
            pLineFLayer = pLineLayer.pLayer
            pf = pLineFLayer.FeatureClass
            pDEMraster = pPrjRasterLayer.pLayer
            ' A missing DEM layer is allowed and only clears bIsRaster; the check below then
            ' requires the line class to carry Z.
            If Not pDEMraster Is Nothing Then
                bIsRaster = True
                pRasterDS = pDEMraster.Raster
            Else
                bIsRaster = False
            End If

            ' Fills bUse3DPnts and bUse3DPntsOnly from the Z/M properties of the line feature
            ' class.
            ApConfigProfilorAH.CheckFeatureClassZM(pf, bUse3DPnts, bUse3DPntsOnly)
            If Not bUse3DPnts AndAlso Not bIsRaster Then
                MsgBox("DEM Raster or a 3D line (Polyline wiht Z) is requried for this operation")
                Exit Sub
            End If

            ' Turns the screen click into a map point and buffers it by the document search
            ' tolerance, so a click near a line, not only exactly on it, finds it.
            Dim pPntOnMap As IPoint = CType(CType(m_app, IMxApplication).Display.FocusScreen.DisplayTransformation.ToMapPoint(X, Y), IPoint)

            Dim pGeom As IGeometry = CType(pPntOnMap, ITopologicalOperator).Buffer(dTol)

            Dim pSrchWindow As ISpatialFilter = New SpatialFilter
            pSrchWindow.Geometry = pGeom
            pSrchWindow.GeometryField = pf.ShapeFieldName

            pSrchWindow.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            ' Only the first intersecting feature is used; with several lines inside the buffer,
            ' which one comes first depends on the cursor order.
            pfCur = pf.Search(pSrchWindow, False)

            pFeat = pfCur.NextFeature
            If Not pFeat Is Nothing Then
                ' The line layer is used through its feature selection so the picked lines are
                ' highlighted on the map.
                pFeatSel = pLineFLayer

                pDict2 = New Hashtable
                pDict = New Hashtable
                pDictSelF = New Hashtable
                pLnHashTable = New Hashtable
                pLnsAll3D = New Hashtable

                'Shift+Click adds the line to the list in the order of selection
                If Shift = 1 Then
                    ' Shift is a key-state bitmask, so this branch runs only when Shift alone is
                    ' held; Shift with Ctrl or Alt goes to the single-line branch.
                    pFeatSel.Add(pFeat)

                    Dim pSelSet As ISelectionSet = pFeatSel.SelectionSet
                    pSelSet.Search(Nothing, False, pfRiverCandidates)

                    pCurrentFeature = pfRiverCandidates.NextFeature()

                    While Not pCurrentFeature Is Nothing
                        ' Lines in the selection set are gathered by OID, skipping duplicate OIDs.
                        If Not pDictSelF.ContainsKey(pCurrentFeature.OID) Then
                            pDictSelF.Add(pCurrentFeature.OID, pCurrentFeature)
                            pDict.Add(pCurrentFeature.OID, -1)
                        End If
                        pCurrentFeature = pfRiverCandidates.NextFeature
                    End While

                    pDict2 = pDictSelF

                    ' The clicked OID is appended under key Count unless already present. Clicking
                    ' OID 12, then Shift+Clicking 7 gives {0:12, 1:7}; Shift+Clicking 12 again
                    ' leaves it unchanged.
                    If dRiverSelectOrder Is Nothing Then dRiverSelectOrder = New Dictionary(Of Integer, Integer)
                    If Not dRiverSelectOrder.ContainsValue(pFeat.OID) Then
                        dRiverSelectOrder.Add(dRiverSelectOrder.Count, pFeat.OID)
                    End If

                    ' Only lines recorded in dRiverSelectOrder are profiled, in click order; lines
                    ' selected by other means stay selected but are skipped.
                    For Each key In dRiverSelectOrder.Keys
                        pFeat = pf.GetFeature(dRiverSelectOrder(key))
                        pLnHashTable.Add(key, pFeat.Shape)
                    Next
                Else
                    ' A plain click restarts the order with this one line and makes it the layer's
                    ' only selected feature.
                    dRiverSelectOrder = New Dictionary(Of Integer, Integer)
                    dRiverSelectOrder.Add(0, pFeat.OID)
                    pDict2.Add(pFeat.OID, pFeat)
                    pLine = pFeat.Shape
                    pLnHashTable.Add(0, pLine)
                    pFeatSel.Clear()
                    pFeatSel.Add(pFeat)
                End If

                Dim pLnSel As IPolyline = pFeat.ShapeCopy

                lTimeStart = DateTime.Now.Ticks

                pLnsAll3D = New Hashtable

                ' Turns the ordered lines into 3D polylines from the DEM and/or line Z. On
                ' success, GetLengthPointsIndex converts them to distance-along-line point sets; a
                ' second set is built only when separate 3D-point lines come back in pPnts3DLines.
                If ApConfigProfilorAH.Get3DPolylinesIndex(pLnHashTable, pLnsAll3D, m_progMgr, pDEMraster, dMinLength, False, 100, bUse3DPnts, pPnts3DLines) Then
                    ApConfigProfilorAH.GetLengthPointsIndex(pLnsAll3D, pPntsLenCur, pLnsLenCur, bFrom2To)
                    If Not pPnts3DLines Is Nothing Then
                        ApConfigProfilorAH.GetLengthPointsIndex(pPnts3DLines, pPntsLen3Dtable, pLnLen3Dtable, bFrom2To)
                    End If

                    ' 10,000,000 is the number of DateTime ticks in one second, so 25,000,000
                    ' elapsed ticks are reported in seconds.
                    sLnGetLenPnts = "GetLengthPointsIndex dt= " + ApConfigBasic.GetDSMsg(lTimeStart, -1L, 10000000L, "0.00", "s")
                    ApConfigWork.apProgMgr.SetMsg(sLnGetLenPnts)

                    ' The length point collection is read as a polyline, so GetLengthPointsIndex
                    ' must return it as a polyline.
                    pTmpln = pLnsLenCur
                    Dim dRiverLength As Double = pTmpln.Length

                    Dim RiverParam As Integer
                    Dim riverParamValue As Integer

                    ' At full trace level, each line's order as "index->OID" (for example "0->12"
                    ' and "1->7") is added below the timing line and shown in a message box.
                    If (ApConfigBasic.ProgDebugLevel And enumDebugDbgLevel.dbAllTrace) = enumDebugDbgLevel.dbAllTrace Then

                        For Each RiverParam In dRiverSelectOrder.Keys
                            riverParamValue = dRiverSelectOrder.Item(RiverParam)
                            If sLnGetLenPnts = "" Then
                                sLnGetLenPnts = CStr(RiverParam) + "->" + CStr(riverParamValue)
                            Else
                                sLnGetLenPnts = sLnGetLenPnts + vbCrLf + CStr(RiverParam) + "->" + CStr(riverParamValue)
                            End If
                        Next
                        MsgBox(sLnGetLenPnts)
                    End If

                    ' Works through each line in click order; a failure on one line is swallowed
                    ' by the empty Catch, so the loop goes on to the next line.
                    For Each RiverParam In dRiverSelectOrder.Keys
                        Try
                            riverParamValue = dRiverSelectOrder.Item(RiverParam)

                            pFeat = pf.GetFeature(riverParamValue)

                            Dim pCustPLineLayS As IPolyline = pFeat.ShapeCopy
                            Dim pCustPLineLayTopS As ITopologicalOperator = pCustPLineLayS

                            ' Reads the line's HYDROID attribute and converts it to an integer.
                            Dim hydroIDLnS As Integer = CInt(ApConfigWork.pApProgMgr.pUtils.GetValue(pFeat, "HYDROID"))

                            Dim polySPnt1 As IPoint = New ESRI.ArcGIS.Geometry.Point
                            Dim polySPnt2 As IPoint = New ESRI.ArcGIS.Geometry.Point

                            ' Shortens the line by 1/500 of its length, so a 1000-unit line loses
                            ' 2 units, before its end points are read.
                            Dim dLen3DPnts3llines As Double = pCustPLineLayS.Length / 500

                            Dim pShrinkedLine As IPolyline = ApConfig.shrinkPolyLine(pCustPLineLayS, dLen3DPnts3llines, 0)

                            pShrinkedLine.QueryFromPoint(polySPnt1)
                            pShrinkedLine.QueryToPoint(polySPnt2)
                        Catch ex As Exception
                        Finally
                            If Not pfByID Is Nothing Then
                                Marshal.ReleaseComObject(pfByID)
                                pfByID = Nothing
                            End If
                        End Try

                    Next
                    Dim dist As Double = pTmpln.Length

                    ' The DEM/line profile goes to the form only when it has points; the 3D-point
                    ' profile is sent with True to tell the two apart.
                    If Not pPntsLenCur Is Nothing AndAlso pPntsLenCur.PointCount > 0 Then
                        m_frmProfileWin.setPointsFH(pPntsLenCur, pLnsLenCur, False)
                    End If
                    If Not pLnLen3Dtable Is Nothing Then
                        m_frmProfileWin.setPointsFH(pPntsLen3Dtable, pLnLen3Dtable, True)
                    End If
                Else
                    ' Reached when Get3DPolylinesIndex returns False; no profile is sent to the
                    ' form.
                    MsgBox("Err in constructing the 3DPolylinesIndex")

                End If
            End If

            ' Redraws the view so the new selection shows, and makes sure the profile window is
            ' visible.
            m_activeview.Refresh()
            If Not m_pDockWin.IsVisible Then
                m_pDockWin.Show(True)
            End If
        Catch ex As Exception
            ' Exceptions are treated as handled when their message is the 20000 sentinel or when
            ' pappError carries "HANDLEDERR"; only the rest are shown and logged.
            Dim bHandledErr As Boolean = False
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) = 0 Then bHandledErr = True
            If Not (pappError Is Nothing) Then
                If pappError.Message = "HANDLEDERR" Then bHandledErr = True
            End If
            If Not bHandledErr Then
                ApConfigBasic.ShowMsg(ex.ToString, MsgBoxStyle.Information, m_caption, False, -1L)
                ApConfig.Write2Log(MyBase.GetType.ToString & ", " & ex.ToString, True, lTimeStart, True, "", Nothing)
            End If
        Finally
            ' The geodatabase cursors are COM objects, so they are released here whether the
            ' method ends normally or not, rather than being left to garbage collection.
            If Not pfRiverCandidates Is Nothing Then
                Marshal.ReleaseComObject(pfRiverCandidates)
                pfRiverCandidates = Nothing
            End If
            If Not pfCur Is Nothing Then
                Marshal.ReleaseComObject(pfCur)
                pfCur = Nothing
            End If
            If Not pfByID Is Nothing Then
                Marshal.ReleaseComObject(pfByID)
                pfByID = Nothing
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Returns 0 when the layers are ready, 1 for the 20000 sentinel from FindLayers and 2 on
    ''' error; only the first case sets the flags.
    ''' </summary>
    Private Function VerifyLayers() As Integer
        Dim lTimeStart As Long = DateTime.Now.Ticks

        Dim bLayersOk As Boolean
        Dim iRet As Integer

        Try
            ' The class field s is passed as the second argument of allLayersOk.
            bLayersOk = ApConfig.allLayersOk(m_apLayers, s)

            If bLayersOk Then
                bELayersOk = True
                bAllLayersOk = True
            ElseIf Not bLayersOk Then

                ' FindLayers takes the field ByRef and replaces m_apLayers with the collection it
                ' builds.
                iRet = FindLayers(m_apLayers)
            End If

        Catch ex As Exception
            ' Any exception during the check counts as a setup failure (2) and is logged.
            bLayersOk = False
            iRet = 2
            ApConfig.Write2Log(MyBase.GetType.ToString & ", " & ex.ToString, True, lTimeStart, True, "", Nothing)

        End Try
        Return iRet

    End Function
    ''' <summary>
    ''' Passes only when both the "Line2Profile" and DEM tags exist with a non-null layer; the DEM
    ''' is checked only after the line layer passes, and here it is required rather than optional.
    ''' </summary>
    Private Function BasicLayersOK(ByVal m_ApLayers As ApFramework.ApLayers) As Boolean
        Dim bLayersOk As Boolean = True
        Dim pPLn As ApLayer

        Try

            pPLn = m_ApLayers.GetApLayerByTagName("Line2Profile")


            If Not pPLn Is Nothing Then
                If pPLn.pLayer Is Nothing Then
                    bLayersOk = False
                End If
            Else
                bLayersOk = False
            End If

            If bLayersOk Then
                pPLn = m_ApLayers.GetApLayerByTagName(k_ProfileDEM)

                If Not pPLn Is Nothing Then
                    If pPLn.pLayer Is Nothing Then
                        bLayersOk = False
                    End If
                Else
                    bLayersOk = False
                End If

            End If

        Catch ex As Exception
            bLayersOk = False
        End Try
        Return bLayersOk

    End Function

    ''' <summary>
    ''' Reads the "Models" list from the ApProfilorAH configuration as "Name,ShortName" pairs
    ''' separated by semicolons, using the built-in list when none is set.
    ''' </summary>
    Public Function ConstructModelNames() As List(Of ApFlowModelName)
        Dim sModels As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ApProfilorAH.Config"),
                                                        "ApProfilor", "Models", "", "")

        If sModels = "" Then
            sModels = "Beckman,B;Cordes,C;Soenksen,So;HighPermeability,HP;Strahm,St"
        End If
        Dim lModelNames As New List(Of ApFlowModelName)
        Dim lName() As String
        Dim pModelName As ApFlowModelName


        ' "Cordes,C" gives Name "Cordes" and ShortName "C". An entry without a comma throws on
        ' lName(1) and is skipped by the empty Catch, so the list may be shorter than the entry
        ' count.
        Dim asModels() As String = sModels.Split(CChar(";"))
        ' The loop variable is the class field s, so after the call s holds the last entry.
        For Each s In asModels

            Try
                lName = s.Split(CChar(","))
                pModelName = New ApFlowModelName() With {.Name = lName(0),
                                                              .ShortName = lName(1)}
                lModelNames.Add(pModelName)

            Catch ex As Exception

            End Try
        Next
        Return lModelNames

    End Function
    ''' <summary>
    ''' The parameter shares the field's name; VerifyLayers passes the field ByRef, so every
    ''' assignment here also replaces the class's layer collection. Returns 0 on success, 1 for the
    ''' 20000 sentinel and 2 on any other failure.
    ''' </summary>
    Private Function FindLayers(ByRef m_apLayers As ApFramework.ApLayers, Optional verbose As Integer = enumApLayerVerbose.iVerboseCtrlY) As Integer
        Dim iVerbose As Integer
        iVerbose = CInt(IIf(ApConfigBasic.ProgDebugLevel = enumDebugDbgLevel.dbNone, 0, 1))

        Dim iRet As Integer = 0
        Try
            'define the layer collection table 
            '------------------

            m_apLayers = New ApFramework.ApLayers

            'open the layers required
            Dim m_ApLayer As ApLayer

            ' The line layer must be a polyline feature class; both entries are added so they are
            ' present even if the layer lookup does not find them.
            m_ApLayer = m_apLayers.Create("Line2Profile", True, ApLayer.ApLayerType.FCp, ApLayer.ApLayerCreation.QNF, Nothing, esriGeometryType.esriGeometryPolyline)
            m_apLayers.Add(m_ApLayer, m_ApLayer.TagName)  'added in case not found

            ' AllowNull lets the DEM be absent, which OnMouseUp accepts when the lines carry Z.
            m_ApLayer = m_apLayers.Create(k_ProfileDEM, True, ApLayer.ApLayerType.Rasterp, ApLayer.ApLayerCreation.QNF)
            m_ApLayer.AllowNull = True
            m_apLayers.Add(m_ApLayer, m_ApLayer.TagName)  'added in case not found

            ' The lookup context (program id, help topic, verbosity, map name, config node) is
            ' keyed by resource strings from the progress manager.
            Dim order As New ApFramework.dCollection
            order.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.ProgramId))
            order.Add(m_helpTopic, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.Help))
            order.Add(verbose, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.Verbose))
            order.Add(m_map.Name, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.Map))
            order.Add(ApConfig.ConfigNodeName(""), m_progMgr.GetResString(ApConfigWork.ApKeyConstants.ConfigName))

            '------------------

            Dim pCollection As ApFramework.dCollection = m_progMgr.GetApLayersByCollection(m_apLayers, order)

            ' The result collection holds the resolved layers at index 0 and an ApError at index
            ' 1; a Nothing at index 0 means the lookup failed, and the field is left Nothing.
            m_apLayers = CType(pCollection.GetValue(0), ApFramework.ApLayers)
            If m_apLayers Is Nothing Then
                '--------------
                Dim pAPError As ApError = CType(pCollection.GetValue(1), ApError)

                If Not pAPError Is Nothing Then
                    ' The 20000 error is reported as 1 without throwing; any other error message,
                    ' or a missing ApError, is thrown and becomes 2 in the Catch.
                    If pAPError.Message = 20000 Then
                        iRet = 1
                    Else
                        Throw New ApplicationException(pAPError.GetErrMsg())
                    End If
                Else
                    Throw New ApplicationException("")
                End If
                '-------------
            End If

        Catch ex As Exception
            iRet = 2

        End Try
        Return iRet

    End Function
End Class
