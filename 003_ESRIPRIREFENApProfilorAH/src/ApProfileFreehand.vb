Option Explicit On 


Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' These IDs and the ProgId identify the tool in the COM registry and in saved customisations;
''' changing them needs re-registration.
''' </summary>
<ComClass(ApProfileFreehand.ClassId, ApProfileFreehand.InterfaceId, ApProfileFreehand.EventsId), ProgId("ESRI.PRIREFEN.ApProfilorAH.ApProfileFreehand")> _
Public NotInheritable Class ApProfileFreehand
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "Class Constants"
    Public Const ClassId As String = "eaa3d4f7-4f9b-469b-a2a4-74cc87bde028"
    Public Const InterfaceId As String = "5349f70c-084d-469f-b4cf-14350e91f02f"
    Public Const EventsId As String = "93f76237-040c-40a1-bc35-f795130e65c0"
#End Region

#Region "class members"
    ''' <summary>
    ''' Key under which the tool's parameters, such as ProfileDEM and the help topic, are read
    ''' from the configuration.
    ''' </summary>
    Dim c_ToolName As String = "FreeHandLineProfileTool"
    Dim k_ProfileDEM As String
    Dim m_app As IApplication
    Dim m_doc As IMxDocument
    Dim m_map As Map
    Dim m_activeview As IActiveView
    Dim m_mousecursor As IMouseCursor
    Dim m_helpTopic As String
    Dim m_progMgr As ApProgworkMgr
    Dim m_utilsGen As ApUtilsGen
    Dim s As String
    Dim m_apLayers As ApLayers
    Dim bELayersOk As Boolean
    Dim bAllLayersOk As Boolean

    Dim m_pDockWinMgr As ESRI.ArcGIS.Framework.IDockableWindowManager
    Dim m_pDockWin As ESRI.ArcGIS.Framework.IDockableWindow
    Dim m_frmProfileWin As ApFormProfileWinAH


    Dim m_mxDoc As IMxDocument = Nothing
    Dim m_mxDocument As MxDocument = Nothing
    Dim m_pageLayout As PageLayout = Nothing

    Dim DNewDocE As IDocumentEvents_NewDocumentEventHandler
    Dim DOpenDocE As IDocumentEvents_OpenDocumentEventHandler
    Dim DMapsChangedE As IDocumentEvents_MapsChangedEventHandler

    Dim DSelChangedE As IActiveViewEvents_SelectionChangedEventHandler
    Dim DFocusMapChangedE As IActiveViewEvents_FocusMapChangedEventHandler
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registering under the MxCommands category is what lists this tool among ArcMap commands.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        ' Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        ' Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces put literal braces round the GUID, giving for example
        ' HKEY_CLASSES_ROOT\CLSID\{eaa3d4f7-4f9b-469b-a2a4-74cc87bde028} for this class.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = Me.GetType.ToString
            m_message = m_caption
            m_toolTip = m_caption
            m_name = Me.GetType.Name
            'try to find a bitmap with the same name as this class in the project
            Dim sBmpResource As String = Me.GetType.Name + ".bmp"
            ' Looks up a bitmap named after the class; a failure is only traced under "Invalid
            ' Bitmap".
            m_bitmap = New Bitmap(Me.GetType, sBmpResource)
            m_cursor = Cursors.Cross

            If m_pDockWin IsNot Nothing Then m_pDockWin.Show(m_pDockWin.IsVisible)

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        Finally

        End Try
    End Sub
#End Region

#Region "Overides"


    Public Overrides Sub OnCreate(ByVal hook As Object)

        Try
            m_app = CType(hook, IApplication)
            ' Get the dockable window manager
            m_pDockWinMgr = CType(hook, IDockableWindowManager)
            Dim inGuid As ESRI.ArcGIS.esriSystem.UID
            inGuid = New ESRI.ArcGIS.esriSystem.UIDClass()
            ' GUID of the dockable window that hosts the profile form; GetDockableWindow
            ' throws if it is not registered, and the catch block then skips all remaining
            ' setup.
            inGuid.Value = "{afd649eb-1c5d-46f9-acfa-6c6f11f27bf6}" ' Get the GUID
            ' Get the dockable window
            m_pDockWin = m_pDockWinMgr.GetDockableWindow(inGuid) ' Exception if not registered.

            m_category = "Arc Hydro Tools"
            m_caption = "Hand-draw a polyline to profile"
            m_message = "Hand-draw a polyline to profile."
            m_name = m_category & "_" & m_caption
            m_toolTip = m_caption
            ' Without the framework the tool stops here, leaving the help file, cursor and
            ' bitmap unset.
            If ApConfig.ApFrameworkLoaded(m_app, False, Me.GetType.ToString) = False Then Exit Sub
            ' The configuration is loaded only once; later tools reuse it.
            If ApConfig.XMLLoaded("ApProfilorAH.Config") = False Then
                Call ApConfig.initConfig("ApProfilorAH.Config", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            End If
            m_utilsGen = ApConfigWork.pApProgMgr.pUtils
            m_helpFile = ApConfigProfilorAH.helpFileName
            m_cursor = Cursors.Cross


            ' The resource name must match the project's root namespace plus the file name, or
            ' the bitmap fails to load and the rest of OnCreate is skipped.
            m_bitmap = New Bitmap(Me.GetType.Assembly.GetManifestResourceStream("ESRI.PRIREFEN.ApProfilorAH.ApProfileFreehand.bmp"))

            m_pDockWin.Show(m_pDockWin.IsVisible)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(Me.GetType.ToString & ", " & ex.ToString, m_caption)
        Finally
        End Try
    End Sub
    Private Sub OnNewOpenDoc()
        ' Handlers attach only when the stored document differs from the current one, so
        ' repeated calls do not subscribe twice to the same object.
        If m_mxDocument IsNot m_app.Document Then
            Dim myMxd As IMxDocument = CType(m_app.Document, IMxDocument)
            ' Assigns current document
            m_mxDocument = myMxd
            ' Wires document events to the class event handler.
            AddHandler m_mxDocument.NewDocument, DNewDocE
            AddHandler m_mxDocument.OpenDocument, DOpenDocE
            AddHandler m_mxDocument.MapsChanged, DMapsChangedE
        End If

        If m_map IsNot m_mxDoc.FocusMap Then
            ' Assigns the focus map.
            m_map = m_mxDoc.FocusMap
            AddHandler m_map.SelectionChanged, DSelChangedE
        End If

        If m_pageLayout IsNot m_mxDoc.PageLayout Then
            ' Assigns a pageLayout object.
            m_pageLayout = m_mxDoc.PageLayout
            AddHandler m_pageLayout.FocusMapChanged, DFocusMapChangedE
        End If
    End Sub
    Private Sub OnMapsChanged()
        ' Same rule as in OnNewOpenDoc: a handler is added only when the focus map is a
        ' different object.
        If m_map Is m_mxDoc.FocusMap Then
            Exit Sub
        End If
        ' Assigns the focus map.
        m_map = m_mxDoc.FocusMap
        AddHandler m_map.SelectionChanged, DSelChangedE

    End Sub
    Public Overrides Sub OnClick()
        Dim StartTime As Long = DateTime.Now.Ticks()
        Dim pMsg As String

        Try

            m_doc = CType(m_app.Document, IMxDocument)
            ''''''access the document's map (data frame)
            m_map = m_doc.FocusMap ' m_map is a tool-specific global declared in the general declarations section
            ' Map implements IActiveView; this reference is what OnMouseDown refreshes after
            ' drawing the profile.
            m_activeview = m_map

            'open a connection to the tool progress (ApProgMgr) database singleton instance
            m_progMgr = ApConfigWork.apProgMgr
            m_utilsGen = m_progMgr.pUtils

            'check if document is saved (if etlevel requires it!)
            If Not m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False) Then
                ' The number becomes the string "20000" and serves as a marker message; the
                ' catch block matches it to leave the unsaved-document case without a dialog
                ' or log entry.
                pMsg = 20000
                Throw New ApplicationException(pMsg)
            End If
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            'show the profile window
            If m_frmProfileWin Is Nothing Then
                m_frmProfileWin = m_pDockWin.UserData
                m_frmProfileWin.init(m_progMgr, m_doc.SearchTolerance)

            End If

            ' Read the ProfileDEM parameter setting from the configuration
            If k_ProfileDEM = "" Then k_ProfileDEM = _
                ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, c_ToolName, "ProfileDEM", "", "")
            ' An empty setting falls back to the HydroDEM tag. The field keeps its value, so
            ' the configuration is read only on the first click.
            If k_ProfileDEM = "" Then k_ProfileDEM = "HydroDEM"


            '   Determine if the optional layers exist or not
            bELayersOk = False
            bAllLayersOk = False

            'Verify if layers exist or not.
            VerifyLayers()
            m_frmProfileWin.bAllLayersOK = bAllLayersOk

            'make sure the helptopic is set or set it with the default value
            If m_helpTopic = "" Then
                m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, c_ToolName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.key_HelpTopic), "", "")
            End If
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)


            ' The window is floated only when hidden, so a position the user chose is kept
            ' while it stays open.
            If Not m_pDockWin.IsVisible Then
                m_pDockWin.Dock(esriDockFlags.esriDockFloat)
                m_pDockWin.Show(True)
            End If
        Catch ex As Exception
            ' Only the "20000" marker is passed over silently; every other error is shown to
            ' the user and written to the log.
            If StrComp(ex.Message, 20000, CompareMethod.Text) = 0 Then
            Else
                MsgBox(Me.GetType.ToString & ", " & ex.ToString, MsgBoxStyle.Information, m_caption)
                ApConfig.Write2Log(Me.GetType.ToString & ", " & ex.ToString, True, StartTime, True, "", Nothing)
            End If

        Finally
            If (ApConfig.ProgDebugLevel And ApConfig.LogSeverity.Debug) <> 0 Then _
                                          ApConfig.Write2Log(Me.GetType.ToString & " completed.", True, StartTime, True, "", Nothing)
            If Not m_mousecursor Is Nothing Then
                m_mousecursor.SetCursor(1)
            End If
        End Try
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            Dim av As ESRI.ArcGIS.Carto.IActiveView = ApConfigWork.apProgMgr.pMap
            ' TrackNew blocks until the user finishes the sketch, so the whole line is
            ' captured inside OnMouseDown and OnMouseUp has nothing to do.
            Dim outPolylineFH As IPolyline = Me.GetPolylineFromMouseClicks(av)
            Dim appLayerDEM As ApLayer
            Dim bOptm As Double = -1
            Dim htStartCoord As New Hashtable
            Dim htLayerAttributes As New Hashtable
            Dim bStat As Boolean
            Dim pPointsFH As IPointCollection
            Dim pDistPoints As IPointCollection

            htStartCoord.Add(0, outPolylineFH)
            ''get the DEM layer 
            appLayerDEM = m_apLayers.GetApLayerByTagName(k_ProfileDEM)
            Dim rasterDEM As IRasterLayer
            rasterDEM = appLayerDEM.pLayer

            ''display the hand-drawn line
            ApConfigWork.pApProgMgr.pUtils.AddGraphicLine(outPolylineFH, ApConfigWork.apProgMgr.pMap, 2, Nothing, 0, "line", False, 0, False)

            'change the mouse cursor to warning symbol
            If m_mousecursor Is Nothing Then m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            'change the form busy symbol
            Me.m_cursor = Cursors.WaitCursor
            'refresh the focusmap (map display)
            av.Refresh()

            ' Only Shift on its own (value 1) takes this branch; any other combination, Shift
            ' with Ctrl included, passes 100 instead of 0.
            If Shift = 1 Then
                bStat = ApConfigProfilorAH.Get3DPolylinesIndex(htStartCoord, htLayerAttributes, m_progMgr, _
                                                               rasterDEM, bOptm, True, 0, False, Nothing)
            Else
                bStat = ApConfigProfilorAH.Get3DPolylinesIndex(htStartCoord, htLayerAttributes, m_progMgr, _
                                                               rasterDEM, bOptm, True, 100, False, Nothing)
            End If
            ' Points are read only after sampling succeeds; otherwise pPointsFH stays Nothing
            ' and the window keeps its previous profile.
            If bStat = True Then
                bStat = ApConfigProfilorAH.GetLengthPointsIndexFH(htLayerAttributes, pPointsFH, pDistPoints)
            End If

            'display the profile on the frmProfileWin
            If Not pPointsFH Is Nothing Then
                ' An empty point set also leaves the previous profile on screen.
                If pPointsFH.PointCount > 0 Then
                    m_frmProfileWin.setPointsFH(pPointsFH, pDistPoints, False)
                End If
            End If

            'make the graphic disappear
            m_activeview.Refresh()


            If Not m_pDockWin.IsVisible Then
                m_pDockWin.Show(True)
            End If

        Catch ex As Exception
            ApConfigWork.apProgMgr.SetMsg(Me.GetType.ToString & ", " & ex.Message)
        Finally
            m_cursor = Cursors.Cross
            If Not m_mousecursor Is Nothing Then m_mousecursor.SetCursor(1)
        End Try
    End Sub
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            Dim mp As IPoint
            Dim av As ESRI.ArcGIS.Carto.IActiveView = ApConfigWork.apProgMgr.pMap
            Dim screen As ESRI.ArcGIS.Display.IScreenDisplay = av.ScreenDisplay
            Dim dt As ESRI.ArcGIS.Display.IDisplayTransformation = screen.DisplayTransformation
            mp = dt.ToMapPoint(X, Y)
            ' Map coordinates are shown to three decimals. Each move overwrites the message
            ' bar, including errors reported by OnMouseDown.
            ApConfigWork.apProgMgr.SetMsg(X & "," & Y & " MapPoint:" & Format(mp.X, "0.000") & "," & Format(mp.Y, "0.000"))
        Catch ex As Exception
            ApConfigWork.apProgMgr.SetMsg(Me.GetType.ToString & ", " & ex.Message)
        End Try
    End Sub


    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub


    ' Draws a polyline onto the screen:
    Public Sub DrawPolyline(ByVal activeView As ESRI.ArcGIS.Carto.IActiveView)
        If Not activeView Is Nothing Then
            ' Obtains screen display and starts drawing:
            Dim screen As ESRI.ArcGIS.Display.IScreenDisplay
            screen = activeView.ScreenDisplay
            ' esriNoScreenCache draws straight to the window; StartDrawing and FinishDrawing
            ' must bracket every draw call on this display.
            screen.StartDrawing(screen.hDC, CShort(ESRI.ArcGIS.Display.esriScreenCache.esriNoScreenCache))

            ' Creates a RubberBand object and uses it to draw the polyline:
            Dim rubberline As ESRI.ArcGIS.Display.IRubberBand = New ESRI.ArcGIS.Display.RubberLine
            Dim c As New ESRI.ArcGIS.Display.RgbColorClass
            Dim sym As ESRI.ArcGIS.Display.ISymbol
            Dim geom As IGeometry
            c.Red = 255
            sym = New ESRI.ArcGIS.Display.SimpleLineSymbol
            DirectCast(sym, ESRI.ArcGIS.Display.ISimpleLineSymbol).Color = c
            ' TrackNew blocks until the user ends the line, and the drawn result is the
            ' tracked shape.
            geom = rubberline.TrackNew(screen, sym)
            screen.SetSymbol(sym)
            screen.DrawPolyline(geom)

            ' Finishes drawing:
            screen.FinishDrawing()
        End If
    End Sub
    ''' <summary>
    ''' A Nothing symbol makes the rubber band use its default symbol; the tracked geometry is
    ''' returned as a polyline.
    ''' </summary>
    Public Function GetPolylineFromMouseClicks(ByVal activeView As ESRI.ArcGIS.Carto.IActiveView) As ESRI.ArcGIS.Geometry.IPolyline
        Dim screen As ESRI.ArcGIS.Display.IScreenDisplay
        Dim rubberline As ESRI.ArcGIS.Display.IRubberBand
        screen = activeView.ScreenDisplay
        rubberline = New ESRI.ArcGIS.Display.RubberLine
        Return rubberline.TrackNew(screen, Nothing)
    End Function

#End Region

#Region "supporting functions"
    ''' <summary>
    ''' Checks what layers are present in the current open document.
    ''' <para>Uses the ini-values to look for layers by name. It gives a return value (0,1,2, 0=sucess)</para>
    ''' </summary>
    ''' <returns>Return value (0,1,2// 0=sucess, 1=inifile problem, 2= other., serious problem)</returns>
    ''' <remarks></remarks>
    Private Function VerifyLayers() As Integer
        Dim startTime As Long = DateTime.Now.Ticks()
        Dim bStat As Boolean
        Dim lStat As Integer

        Try
            'is everything loaded that is in ini?
            bStat = ApConfig.allLayersOk(m_apLayers, s)
            ' bAllLayersOk means every configured layer loaded; bELayersOk needs only the DEM,
            ' as tested by BasicLayersOK.
            If bStat = True Then
                bELayersOk = True
                bAllLayersOk = True

            ElseIf bStat = False Then
                'if not, find as many layers based on their ini file layer name 
                'Don't create missing ranks yet, only create them on-demand :
                'ie when info gets inserted in the grid.
                '(Not doing this will messup the ranking concept
                If m_apLayers Is Nothing Then '
                    lStat = FindLayers(m_apLayers, 1) 'not verbose
                    If lStat = 0 Then
                        bStat = ApConfig.allLayersOk(m_apLayers, s)
                        If bStat = True Then
                            bELayersOk = True
                            bAllLayersOk = True
                        Else
                            bELayersOk = BasicLayersOK(m_apLayers) 'checkout the basic layers
                        End If
                    End If
                Else 'm_aplayers is something:
                    ' An existing collection that still holds the DEM is reused as is; only a
                    ' missing DEM forces FindLayers to rebuild it.
                    If Not BasicLayersOK(m_apLayers) Then
                        'find all layers again (new layers make be added, but the changes should be retained.
                        'does not solve it when there was a layer , but now the source is empty for whatever reason
                        'however, this situation should not happen since presence of the required layer is checked upon
                        'loading a document (ao_activatedocument).
                        lStat = FindLayers(m_apLayers, 1)
                        If lStat = 0 Then
                            bStat = ApConfig.allLayersOk(m_apLayers, s)
                            If bStat = True Then
                                bELayersOk = True
                                bAllLayersOk = True
                            Else
                                bELayersOk = BasicLayersOK(m_apLayers) 'checkout the basic layers
                            End If
                        End If
                    Else
                        'basicLayersOK=true and some extra levles wer not found
                        'every was fine before except one or more extra layers were
                        'not found. 

                        bELayersOk = True
                        ' Missing optional layers still count as success, with bAllLayersOk
                        ' left False.
                        lStat = 0
                    End If
                End If
            End If

        Catch ex As Exception
            bStat = False
            ' Any exception returns 2 and leaves both flags as they were before the call.
            lStat = 2
            ApConfig.Write2Log(Me.GetType.ToString & ", " & ex.ToString, True, startTime, True, "", Nothing)
        End Try
        Return lStat
    End Function
    ''' <summary>
    ''' True only when the DEM tag is registered and holds a layer object; any exception counts
    ''' as False.
    ''' </summary>
    Private Function BasicLayersOK(ByVal m_ApLayers As ApLayers) As Boolean
        Dim pLayer As ApLayer
        Dim bFsKeepLayer As Boolean = True
        Try
            If bFsKeepLayer = True Then
                pLayer = m_ApLayers.GetApLayerByTagName(k_ProfileDEM)
                If pLayer Is Nothing Then
                    bFsKeepLayer = False
                Else
                    If pLayer.pLayer Is Nothing Then
                        bFsKeepLayer = False
                    End If
                End If
            End If


        Catch ex As Exception
            bFsKeepLayer = False
        End Try
        Return bFsKeepLayer
    End Function
    ''' <summary>
    ''' m_apLayers is ByRef, so the caller's collection is replaced, and may come back as
    ''' Nothing. Returns 0 when found, 1 for the "20000" marker error, 2 for any other failure.
    ''' </summary>
    Private Function FindLayers(ByRef m_apLayers As ApLayers, _
                         Optional ByVal verbose As Integer = 1) As Integer
        Dim bVerbose As Integer = IIf(ApConfig.ProgDebugLevel = 0, 0, 1)
        Dim bLayersGatherIsOK As Integer = 0

        Try
            '   searches for layers: the layers in dGrabLayers need to exist or 
            '  an error is thrown that will have to be catched and handled by the calling routine:
            '   Un-specified layers are not filled with layer info.
            '   
            '   Searchstring in configfile: <add key="TargetLayers" value = "save , error_profile, DEM 3m, Networkj"/>
            '   Inititialize the Layers class

            '  Initialize the layers
            m_apLayers = New ApLayers

            Dim apLayer As ApLayer = Nothing
            ' Only the DEM is registered, under its configured tag; the other layers in the
            ' configuration are not requested here.
            apLayer = m_apLayers.Create(k_ProfileDEM, True, ApLayer.ApLayerType.RasterCoverage, ApLayer.ApLayerCreation.TryGeodatabase)
            m_apLayers.Add(apLayer, apLayer.TagName)

            Dim inputsNeeded As New dCollection

            ' Each input is keyed by a resource string, so these keys must match what
            ' GetApLayersByCollection looks up.
            inputsNeeded.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.key_panelCaption))
            inputsNeeded.Add(m_helpTopic, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.key_HelpTopic))
            inputsNeeded.Add(verbose, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.key_EL_VERBOSE))
            inputsNeeded.Add(m_map.Name, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.key_mapName))
            inputsNeeded.Add(ApConfig.ConfigNodeName, m_progMgr.GetResString(ApConfigWork.ApKeyConstants.key_ConfigXMLFileName))

            'these layers must be found for this module to function
            Dim c As dCollection = m_progMgr.GetApLayersByCollection(m_apLayers, inputsNeeded)

            ' examine output of c ; collection with one layer.
            ' if the layer is empty , an error message is returned in the ApError class
            ' There are two ways to errorhandle here. One uses the return code of the function , 
            '  The other used the returned object (is nothing or not
            ' since we just discuss missing files, we can use the object but need that agreement with 
            ' all object.
            m_apLayers = c.GetValue(0)
            If m_apLayers Is Nothing Then
                Dim er As ApError = c.GetValue(1)
                If Not er Is Nothing Then
                    ' The same "20000" marker used in OnClick returns 1 instead of raising an
                    ' error.
                    If er.Message = CStr(20000) Then
                        bLayersGatherIsOK = 1
                    Else
                        Throw New ApplicationException(er.GetErrMsg)
                    End If
                Else
                    'throw a meaningless error
                    Throw New ApplicationException("")
                End If
            End If

        Catch ex As Exception
            bLayersGatherIsOK = 2
            MsgBox(Me.GetType.ToString & ", " & ex.Message, MsgBoxStyle.Information, m_caption)
        End Try

        Return bLayersGatherIsOK
    End Function
    Public Overrides Function Deactivate() As Boolean
        Dim startTime As Long = DateTime.Now.Ticks()
        ' Clearing the cache makes the next OnClick search the map again rather than reuse
        ' layers from a previous document or map.
        m_apLayers = Nothing
        Return True
    End Function

#End Region
End Class
