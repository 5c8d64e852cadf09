' Implements an ArcMap tool that lets the user sketch a road as a polyline and stores it as a new
' feature. OnCreate loads the shared XML configuration and finds a dockable window, which it
' floats and hides. OnClick opens the vector workspace, reads the GLAlternatives row whose
' AlternativeName equals the focus map's name, and resolves that row's TargetLayer dataset to
' m_targetlayer. OnMouseDown then tracks the line, writes it into that layer's feature class and,
' when the dockable window is visible, clicks its form's analysis button. OnClick has to run
' before OnMouseDown, because m_targetlayer is only set in OnClick.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports System.IO
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApFramework.ApConfigG

''' <summary>
''' The three GUIDs here must match ClassId, InterfaceId and EventsId below, so that the COM
''' identity and the constants stay in step.
''' </summary>
<ComClass("74b76d40-9aae-45f9-9cda-06f51346495b", "63dca80f-67d9-4968-b6f3-355e2074182c", "dd1ce065-e59c-49ec-a7a8-a829a119b825"), ProgId("ESRI.PRIREFEN.GRAIPLite.GLCreateRoad")>
Public NotInheritable Class GLCreateRoad
    Inherits BaseTool
#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)>
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisible(False)>
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string are literal braces, so a type GUID of abc-123
        ' gives the key HKEY_CLASSES_ROOT\CLSID\{abc-123}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' These repeat the GUIDs from the ComClass attribute, and a change to one must be made in both
    ''' places.
    ''' </summary>
    Public Const ClassId As String = "74b76d40-9aae-45f9-9cda-06f51346495b"
    Public Const InterfaceId As String = "63dca80f-67d9-4968-b6f3-355e2074182c"
    Public Const EventsId As String = "dd1ce065-e59c-49ec-a7a8-a829a119b825"
    ''' <summary>
    ''' Used by OnClick as the function name when it looks up the help topic in the configuration.
    ''' </summary>
    Private c_ToolName As String = "GLCreateNewRoad"
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As Map
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor

    Private m_helpTopic As String
    Private m_progMgr As ApProgworkMgr
    Private m_utilsGen As ApUtilsGen
    Dim s As String
    Dim m_apLayers As ApLayers
    ''' <summary>
    ''' Set by OnClick from the GLAlternatives table and read by OnMouseDown as the layer that
    ''' receives new road features.
    ''' </summary>
    Public m_targetlayer As IFeatureLayer

    Private m_pDockWinMgr As IDockableWindowManager
    Private m_pDockWin As IDockableWindow
    Private m_frmMain As frmMain
    Private m_mxDoc As IMxDocument
    Private m_mxDocument As MxDocument
    Private m_pageLayout As PageLayout
    ''' <summary>
    ''' These delegates are attached in OnNewOpenDoc and OnMapsChanged to the current document, map
    ''' and page layout.
    ''' </summary>
    Private DNewDocE As IDocumentEvents_NewDocumentEventHandler
    Private DOpenDocE As IDocumentEvents_OpenDocumentEventHandler
    Private DMapsChangedE As IDocumentEvents_MapsChangedEventHandler
    Private DSelChangedE As IActiveViewEvents_SelectionChangedEventHandler
    Private DFocusMapChangedE As IActiveViewEvents_FocusMapChangedEventHandler


    Public Sub New()
        MyBase.New()
        Try
            m_category = "GRAIPLite" 'localizable text
            ' These type-based captions are placeholders, and OnCreate replaces them with the
            ' displayed "Create New Road" text.
            m_caption = Me.GetType.ToString
            m_message = m_caption 'localizable text
            m_toolTip = m_caption 'localizable text
            m_name = Me.GetType.Name


            Dim bitmapResourceName As String = Me.GetType.Name + ".bmp"
            m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)

            m_cursor = Cursors.Cross
        Catch ex As System.Exception
            ' A missing embedded bitmap is only traced, so construction still succeeds without a
            ' button image.
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    'Occurs when this tool is created

    Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
        ' Any exception here is traced and not rethrown so the host can still create the tool. In that case
        ' m_pDockWin may stay Nothing, which OnMouseDown checks before using it.
        Try
            'Initial pApp by assign hook to IApplication, ie IApplication = hook
            m_app = hook
            m_category = "GRAIPLite" 'localizable text
            m_caption = "Create New Road" 'localizable text
            m_message = "Create New Road" 'localizable text
            m_name = m_category + "_" + Me.m_caption   'unique identifier, non-localizable (e.g. "MyCategory_MyTool")
            m_toolTip = m_caption

            ' When the framework is not loaded the method returns here, leaving m_utilsGen and the
            ' dockable window unset.
            If ApConfig.ApFrameworkLoaded(m_app, False, Me.GetType.ToString) Then
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then _
                    ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                m_utilsGen = ApConfigWork.pApProgMgr.pUtils
            Else
                Exit Sub
            End If

            ' Stores the parsed ArcHydroTools.xml under the default node name, which OnClick later
            ' reads through ConfigNodeName("").
            ApConfig.ConfigNodeName("") = apProgMgr.LoadXml(ApConfig.AppPath() + "ArcHydroTools.xml")

            MyBase.m_helpFile = ApConfig.helpFileName

            m_cursor = Cursors.Cross
            'This loads a tool bar button bitmap from embedded resources
            m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.GRAIPLite.GLCreateRoad.bmp"))
            If TypeOf hook Is IMxApplication Then
                'retrieve pointer to DockWindowManager interface
                m_pDockWinMgr = DirectCast(hook, IDockableWindowManager)

                Dim pUID As UID = New UIDClass
                ' Looks up the dockable window registered under this ID; OnMouseDown later reads
                ' its UserData as frmMain.
                pUID.Value = "{c1f1d4f2-3e18-4bed-b9d9-f06c9b5b27b4}"
                m_pDockWin = m_pDockWinMgr.GetDockableWindow(pUID)
                m_app = hook
                m_doc = m_app.Document
                ' The window is floated and hidden at creation and is only used once the user
                ' makes it visible.
                m_pDockWin.Dock(esriDockFlags.esriDockFloat)
                m_pDockWin.Show(False)
            End If

        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(Me.GetType.ToString & ", " + ex.ToString, "OnCreate")
        End Try
    End Sub
    Private Sub OnNewOpenDoc()

        ' Handlers are attached only when the document object changes, so repeated calls on the
        ' same document do not add duplicate handlers.
        If m_mxDocument IsNot CType(m_app.Document, MxDocument) Then
            m_mxDocument = CType(m_app.Document, MxDocument)

            AddHandler CType(m_mxDocument, IDocumentEvents_Event).NewDocument, DNewDocE
            AddHandler CType(m_mxDocument, IDocumentEvents_Event).OpenDocument, DOpenDocE
            AddHandler CType(m_mxDocument, IDocumentEvents_Event).MapsChanged, DMapsChangedE

        End If

        ' The same rule holds for the focus map and the page layout: a new object gets its
        ' handler, and an unchanged one is skipped.
        If m_map IsNot CType(m_mxDoc.FocusMap, Map) Then
            m_map = CType(m_mxDoc.FocusMap, Map)
            AddHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, DSelChangedE
        End If

        If m_pageLayout IsNot CType(m_mxDoc.PageLayout, PageLayout) Then
            m_pageLayout = CType(m_mxDoc.PageLayout, PageLayout)
            AddHandler CType(m_pageLayout, IActiveViewEvents_Event).FocusMapChanged, DFocusMapChangedE
        End If
    End Sub
    Private Sub OnMapsChanged()
        ' A new focus map gets its SelectionChanged handler, and an unchanged map is left alone.
        If m_map IsNot CType(m_mxDoc.FocusMap, Map) Then

            m_map = CType(m_mxDoc.FocusMap, Map)
            AddHandler CType(m_map, IActiveViewEvents_Event).SelectionChanged, DSelChangedE

        End If
    End Sub

    Public Overloads Overrides Sub OnClick()

        Dim sQueryFileName As String
        Dim bXMLLoaded As Boolean
        Dim startTime As Long = System.DateTime.Now.Ticks
        Dim pWorkspace As IWorkspace
        Dim pTable As ITable
        Dim pCursor As ICursor

        Try
            Dim pDataset As String
            m_doc = m_app.Document
            m_map = CType(m_doc.FocusMap(), Map)

            m_activeview = m_map
            m_progMgr = ApConfigWork.apProgMgr
            m_utilsGen = m_progMgr.pUtils
            ' An unsaved document raises the 20000 exception, and the Catch block treats that case
            ' as silent.
            If Not m_utilsGen.IsDocumentSaved(m_app, "", Me.m_caption) Then
                Throw New ApplicationException(20000)
            End If

            '''Initial cursor
            m_mousecursor = New MouseCursorClass()
            m_mousecursor.SetCursor(2)
            If m_helpTopic = "" Then _
                m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), c_ToolName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.conTopic))
            ' Falls back to the caption when neither the existing topic nor the configuration
            ' supplies one.
            m_helpTopic = IIf(m_helpTopic = "", Me.m_caption, m_helpTopic)
            m_helpTopic = "Create Road"

            ApConfigWork.apProgMgr.VerifyTargetLocation(ApConfigWork.apProgMgr.enumProgMode.Vector, ApConfig.ConfigNodeName(""), "")
            sQueryFileName = ApConfigWork.apProgMgr.GetVectorLocation(ApConfig.ConfigNodeName(""))
            pWorkspace = Nothing
            ' The extension check ignores case, so a path ending in .mdb opens as an Access
            ' workspace. Any other path is split for the file geodatabase call, so work\roads.gdb
            ' becomes directory work and name roads.gdb.
            If sQueryFileName.ToUpper.EndsWith(".MDB") Then
                pWorkspace = ApConfigWork.pApProgMgr.pUtils.OpenAccessWorkSpace(sQueryFileName, 0)
            Else
                pWorkspace = ApConfigWork.apProgMgr.pUtils.Try2OpenOrCreateFileGDB(System.IO.Path.GetDirectoryName(sQueryFileName), System.IO.Path.GetFileName(sQueryFileName), 0, bXMLLoaded)
            End If


            pTable = m_progMgr.pUtils.OpenTable(pWorkspace, "GLAlternatives")
            Dim pQueryFilter As IQueryFilter = New QueryFilter

            ' Single quotes in the map name are doubled for the SQL literal, so a map called
            ' Road's Alt gives AlternativeName='Road''s Alt'.
            pQueryFilter.WhereClause = "AlternativeName=" & Chr(39) & m_map.Name.Replace("'", "''") & Chr(39)
            pCursor = pTable.Search(pQueryFilter, False)
            Dim pRow As IRow = pCursor.NextRow
            ' Every matching row is read, and when several rows match, the TargetLayer of the last
            ' one is kept.
            While pRow IsNot Nothing
                pDataset = pRow.Value(pRow.Fields.FindField("TargetLayer"))
                pRow = pCursor.NextRow
            End While

            m_targetlayer = m_progMgr.pUtils.GetpLayerByDatasetName(m_map, pDataset, pWorkspace.PathName)

        Catch ex As System.Exception
            ' With Option Strict Off, the message of ApplicationException(20000) is the text
            ' 20000, so only the unsaved-document case skips the message box and the log entry.
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                MsgBox(Me.GetType.ToString & ", " + ex.ToString, MsgBoxStyle.Information, Me.m_caption)
                ApConfig.Write2Log(Me.GetType.ToString & ", " + ex.ToString, True, startTime, True, "", Nothing)

            End If
        Finally
            ' And -1 leaves any nonzero debug level nonzero, so the completion line is logged
            ' whenever debugging is on at any level.
            If ApConfigBasic.ProgDebugLevel And -1 Then
                ApConfig.Write2Log(Me.GetType.ToString + " completed.", True, startTime, True, "", Nothing)
            End If
            If Not m_mousecursor Is Nothing Then m_mousecursor.SetCursor(1)
            ' The cursor is released explicitly so the underlying COM cursor on the table does not
            ' wait for garbage collection.
            If Not pCursor Is Nothing Then

                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing

            End If

        End Try
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Try
            ' Tracking blocks here until the user finishes the rubber-band line, and only then are
            ' the wait cursor and refresh applied.
            Dim aview As IActiveView = DirectCast(ApConfigWork.apProgMgr.pMap(), IActiveView)
            Dim p As IPolyline = Me.GetPolylineFromMouseClicks(aview)
            If m_mousecursor Is Nothing Then m_mousecursor = New MouseCursorClass()
            m_mousecursor.SetCursor(2)

            m_cursor = Cursors.WaitCursor
            aview.Refresh()

            ' Needs m_targetlayer from OnClick. Any failure from here on, including a missing
            ' layer, is reported through SetMsg instead of a dialog.
            Dim featureClass As IFeatureClass = m_targetlayer.FeatureClass()
            Dim feature As IFeature = featureClass.CreateFeature()
            feature.Value(featureClass.FindField(featureClass.ShapeFieldName)) = p
            feature.Store()


            ' UserData is read only while the window is visible, and the form reference kept from
            ' an earlier click is reused otherwise.
            If Not m_pDockWin Is Nothing Then
                If m_pDockWin.IsVisible Then
                    m_frmMain = m_pDockWin.UserData
                End If
            End If
            If m_frmMain IsNot Nothing Then
                m_frmMain.btnOpenAnalysis.PerformClick()
            End If


        Catch ex As System.Exception
            apProgMgr.SetMsg(Me.GetType.ToString & ", " + ex.Message)

        Finally

            ' Runs on success and on failure, so the tool always returns to the cross cursor after
            ' each click.
            m_cursor = Cursors.Cross
            m_mousecursor.SetCursor(1)
        End Try
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            ' Converts the pixel position to map units. For example, a map X of 1234.56789 shows
            ' as 1234.568 through the "0.000" format.
            Dim pPoint As IPoint = DirectCast(apProgMgr.pMap, IActiveView).ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            apProgMgr.SetMsg(CStr(X) & "," & CStr(Y) & " MapPoint:" & _
                Format(pPoint.X, "0.000") & "," & Format(pPoint.Y, "0.000"))
        Catch er As Exception
            apProgMgr.SetMsg(Me.GetType.ToString & ", " + er.Message)
        End Try

    End Sub

    Public Sub DrawPolyline(ByVal activeView As IActiveView)
        ''Return if the active view is nothing
        If activeView Is Nothing Then
            Return
        End If

        ''Create a rubber band polyline object for tracking
        Dim rubberBand As IRubberBand = New RubberLine
        Dim screenDisplay As IScreenDisplay

        screenDisplay = activeView.ScreenDisplay
        ' StartDrawing must be paired with the FinishDrawing at the end of this method, and the
        ' line is drawn with a symbol whose only colour component set is red.
        screenDisplay.StartDrawing(screenDisplay.hDC, CShort(esriScreenCache.esriNoScreenCache))

        ''Create a color
        Dim color As IRgbColor = New RgbColor
        color.Red = 255

        Dim lineSymbol As ISimpleLineSymbol = New SimpleLineSymbol
        lineSymbol.Color = color
        Dim symbol As ISymbol = CType(lineSymbol, ISymbol)

        ''Track returns the geometry of the mouse clicks
        Dim polylineGeometry As IGeometry = rubberBand.TrackNew(screenDisplay, symbol)

        ''Draw the outline of the polyline
        screenDisplay.SetSymbol(symbol)
        screenDisplay.DrawPolyline(polylineGeometry)
        screenDisplay.FinishDrawing()
    End Sub

    Public Function GetPolylineFromMouseClicks(ByVal activeView As IActiveView) As IPolyline
        ''Create a rubber band polyline object for tracking
        Dim rubberBand As IRubberBand = New RubberLine
        Dim screenDisplay As IScreenDisplay

        screenDisplay = activeView.ScreenDisplay

        ''Track returns the geometry of the mouse clicks
        Dim polylineGeometry As IGeometry = rubberBand.TrackNew(screenDisplay, Nothing)
        ' TrackNew returns the sketched geometry from the clicks, and with no symbol given the
        ' sketch is shown only while the user is drawing.
        Return CType(polylineGeometry, IPolyline)
    End Function

    ''' <summary>
    ''' Returning True always allows the tool to be deactivated after m_apLayers is cleared.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        m_apLayers = Nothing
        Return True

    End Function
End Class
