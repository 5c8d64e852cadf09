' Implements an ArcMap map tool that profiles river lines: a plain click picks one line and a
' Shift+click appends further lines in click order. For each picked line it reads flow values at
' both ends and elevations where cross-section lines with a matching RiverID cross it, measures
' each point's distance along a combined profile polyline, and passes the results to a dockable
' profile window. OnCreate binds the application, the dockable window and the configuration.
' OnClick checks that the document is saved, obtains the form and verifies the layers. FindLayers
' builds the layer set and the flow-item lists that OnMouseUp reads. The selection order, flow
' items and direction flag are kept in fields, so each click builds on state left by earlier
' calls.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Collections.Generic

Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster

''' <summary>
''' Registered with COM under the three identifiers declared below, and derived from BaseTool so
''' ArcMap drives it through OnCreate, OnClick, OnMouseUp and Deactivate.
''' </summary>
<ComClass(ApToolLineProfile.ClassId, ApToolLineProfile.InterfaceId, ApToolLineProfile.EventsId), _
ProgId("ESRI.PRIREFEN.ApProfilorAH.ApToolLineProfile")> _
Public NotInheritable Class ApToolLineProfile
    Inherits BaseTool
#Region "Class constants"
    ''' <summary>
    ''' These constants feed the ComClass attribute, so changing any of them changes the COM
    ''' identity the tool is registered under.
    ''' </summary>
    Public Const ClassId As String = "d52fe19b-b899-4ee4-804f-c33e1585fe8f"
    Public Const InterfaceId As String = "fddfbbd7-d38b-4465-8a93-313086aa0ebb"
    Public Const EventsId As String = "98b7774c-66e1-42e6-83d6-bf0ab4c5e9f6"
#End Region
    ''' <summary>
    ''' Function name under which OnClick looks up the "RawDEM" parameter and the help topic in the
    ''' configuration.
    ''' </summary>
    Private c_ToolName As String = "LineProfileTool"
    ''' <summary>
    ''' Tag name of the DEM layer, filled the first time OnClick runs, from configuration or else
    ''' "RawDEM"; BasicLayersOK uses it, whereas OnMouseUp and FindLayers use the literal "RawDEM"
    ''' tag.
    ''' </summary>
    Private k_ProfileDEM As String
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.Map
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_helpTopic As String
    Private m_progMgr As ApProgworkMgr
    Private m_utilsGen As ApUtilsGen
    ''' <summary>
    ''' Shared scratch string: it is passed to ApConfig.allLayersOk and reused as the loop variable
    ''' in ConstructModelNames and ConstructFlowList.
    ''' </summary>
    Private s As String
    ''' <summary>
    ''' Required layer set, assigned by FindLayers through its ByRef parameter and cleared in
    ''' Deactivate.
    ''' </summary>
    Private m_apLayers As ApLayers
    ''' <summary>
    ''' Set True only when VerifyLayers or FindLayers reports that all layers are found; OnMouseUp
    ''' re-verifies layers whenever this is False.
    ''' </summary>
    Private bELayersOk As Boolean
    Private bAllLayersOk As Boolean
    ''' <summary>
    ''' Dockable window manager taken from the hook in OnCreate; the window hosts the profile form,
    ''' which OnClick obtains once from the window's UserData.
    ''' </summary>
    Private m_pDockWinMgr As IDockableWindowManager
    Private m_pDockWin As IDockableWindow
    Private m_frmProfileWin As ApFormProfileWinAH
    Private m_mxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_mxDocument As ESRI.ArcGIS.ArcMapUI.MxDocument
    Private m_pageLayout As ESRI.ArcGIS.Carto.PageLayout

    '' to load the document data and event listeners.
    Private DNewDocE As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_NewDocumentEventHandler
    Private DOpenDocE As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_OpenDocumentEventHandler
    Private DMapsChangedE As ESRI.ArcGIS.ArcMapUI.IDocumentEvents_MapsChangedEventHandler
    '' to handle the feature selcected event.
    Private DSelChangedE As ESRI.ArcGIS.Carto.IActiveViewEvents_SelectionChangedEventHandler
    '' to handle the focus map changed event.
    Private DFocusMapChangedE As IActiveViewEvents_FocusMapChangedEventHandler
    ''' <summary>
    ''' Click order of the selected river lines: the key is the position (0, 1, 2 ...) and the value
    ''' is the feature OID. For example, a click on OID 17 followed by a Shift+click on OID 42 gives
    ''' {0:17, 1:42}, and a plain click resets it to one entry.
    ''' </summary>
    Private dRiverSelectOrder As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' One flow item per return year, first built by ConstructFlowList and then replaced by the
    ''' list the input form returns.
    ''' </summary>
    Private m_lFlowItems As List(Of ApFlowItem)
    ''' <summary>
    ''' Flow items keyed by ReturnYear, rebuilt only after the input form in FindLayers succeeds;
    ''' OnMouseUp reads Q values and elevation fields through it.
    ''' </summary>
    Private m_dApFlowItems As Dictionary(Of Integer, ApFlowItem)
    ''' <summary>
    ''' Profile direction passed to GetLengthPointsIndex; FindLayers sets it to the negation of the
    ''' form's "from downstream" checkbox.
    ''' </summary>
    Private bFrom2To As Boolean = False
    ''' <summary>
    ''' Tag of the cross-section line layer whose features carry a RiverID and elevation fields.
    ''' </summary>
    Public Const LN_XLine As String = "XLine"
    Public Const FN_RiverID = "RiverID"

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration hooks: they add and remove the class under the ArcMap command category
    ''' through MxCommands, so the tool appears in the customize dialog.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The tripled braces escape to literal braces, giving a key of the form
        ' HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' Sets default captions and cursor; OnCreate later overwrites the category, caption, message,
    ''' name and tooltip.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_category = "Arc Hydro Tools" 'localizable text 
            m_caption = Me.GetType.ToString()   'localizable text
            m_message = "River line Z/Q profile"   'localizable text 
            m_toolTip = "River line Z/Q profile" 'localizable text 
            m_name = Me.GetType.Name    're-nameable int
            Dim bmpFileName As String = Me.GetType.Name + ".bmp"
            ' Loads the bitmap from the embedded resource named after the type; a missing resource
            ' is only traced, so the tool is still constructed without an icon.
            m_bitmap = New System.Drawing.Bitmap(Me.GetType, bmpFileName)
            m_cursor = System.Windows.Forms.Cursors.Cross
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this tool is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' The hook is cast both to IApplication and to IDockableWindowManager, and the profile
        ' window is fetched by its fixed UID, so that window must be registered before the tool is
        ' created.
        Try
            Me.m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
            m_pDockWinMgr = CType(hook, ESRI.ArcGIS.Framework.IDockableWindowManager)
            Dim uid As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass()
            uid.Value = "{afd649eb-1c5d-46f9-acfa-6c6f11f27bf6}"
            m_pDockWin = m_pDockWinMgr.GetDockableWindow(uid)
            m_category = "Arc Hydro Tools"
            m_caption = "Polyline Profile" 'localizable text
            m_message = "Shift+Click to select more than one line to profile."
            m_name = m_category & "_" & m_caption
            m_toolTip = m_caption
            ' The configuration XML is initialized only if it is not loaded yet; when the
            ' framework check fails, the method returns early, skipping the help file, bitmap and
            ' window setup.
            If ApConfig.ApFrameworkLoaded(m_app, False, Me.GetType.ToString()) Then
                If ApConfig.XMLLoaded("ApProfilorAH.Config") = False Then
                    ApConfig.initConfig("ApProfilorAH.Config", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                End If
                m_utilsGen = ApConfigWork.pApProgMgr.pUtils
            Else

                m_utilsGen = ApConfigWork.pApProgMgr.pUtils
                Return
            End If
            m_helpFile = ApConfigProfilorAH.helpFileName
            m_cursor = System.Windows.Forms.Cursors.Cross
            m_bitmap = New System.Drawing.Bitmap(Me.GetType.Assembly.GetManifestResourceStream("ESRI.PRIREFEN.ApProfilorAH.ApToolLineProfile.bmp"))

            ' Passing the current visibility leaves the window shown or hidden as it already was.
            m_pDockWin.Show(m_pDockWin.IsVisible)
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString, Me.GetType.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Re-attaches document, map and page-layout handlers only when the object reference has
    ''' changed, so repeated calls do not add the same handler twice; the focus map and page layout
    ''' are read from m_mxDoc, not from m_mxDocument.
    ''' </summary>
    Private Sub OnNewOpenDoc()
        If Not m_mxDocument Is m_app.Document Then

            m_mxDocument = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.MxDocument)
            With m_mxDocument

                AddHandler .NewDocument, DNewDocE
                AddHandler .OpenDocument, DOpenDocE
                AddHandler .MapsChanged, DMapsChangedE

            End With
        End If
        If Not m_map Is m_mxDoc.FocusMap Then

            m_map = m_mxDoc.FocusMap

            With m_map
                AddHandler .SelectionChanged, DSelChangedE
            End With
        End If

        If Not m_pageLayout Is m_mxDoc.PageLayout Then
            m_pageLayout = m_mxDoc.PageLayout

            AddHandler m_pageLayout.FocusMapChanged, DFocusMapChangedE

        End If
        ' After rebinding, the selection handler is run once so the new map's state is taken up
        ' straight away.
        OnSelectionChanged()
    End Sub

    '' to handle the focus map changed event.
    Private Sub OnMapsChanged()
        ' Only the focus map is compared here; a new map object gets the selection handler and the
        ' previous one keeps its own.
        If Not m_map Is m_mxDoc.FocusMap Then

            m_map = m_mxDoc.FocusMap

            With m_map
                AddHandler .SelectionChanged, DSelChangedE
            End With
        End If
        OnSelectionChanged()
    End Sub
    '' to take actions after a selection changed.
    Private Sub OnSelectionChanged()

    End Sub
    ''' <summary>
    ''' Occurs when this tool is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()
        ' Start tick, passed to Write2Log so the log can report elapsed time for this click.
        Dim t1 As Long = DateTime.Now.Ticks
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map


            ' An unsaved document raises an exception whose message is the sentinel "20000"; the
            ' catch block compares against it and skips the dialog and log, while Finally still
            ' logs completion.
            If m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False) = False Then
                Dim strError As String = CStr(20000)
                Throw New System.ApplicationException(strError)
            End If
            m_mousecursor = New MouseCursor()
            m_mousecursor.SetCursor(2)
            m_progMgr = ApConfigWork.apProgMgr
            m_utilsGen = m_progMgr.pUtils

            ' The form is taken from the dockable window's UserData and initialized with the
            ' document search tolerance only once; later clicks reuse it.
            If m_frmProfileWin Is Nothing Then
                Try

                    m_frmProfileWin = m_pDockWin.UserData
                    m_frmProfileWin.init(m_progMgr, m_doc.SearchTolerance)
                Catch ex1 As Exception
                    MsgBox("Error on init Dock Form 1." + vbCrLf + ex1.ToString)
                End Try

            End If
            ' The DEM tag is resolved once: first from the tool's configuration parameter, then
            ' from the literal default.
            If k_ProfileDEM = "" Then
                k_ProfileDEM = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, c_ToolName, "RawDEM", "", "")
            End If
            If k_ProfileDEM = "" Then
                k_ProfileDEM = "RawDEM"
            End If
            ' Both flags are cleared before VerifyLayers so that a failed verification leaves them
            ' False, and the form is told the result.
            bELayersOk = False
            bAllLayersOk = False
            VerifyLayers()
            m_frmProfileWin.bAllLayersOK = bAllLayersOk
            If m_helpTopic = "" Then
                m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName, c_ToolName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.sXMLHelpTopic), "", "")
            End If
            ' Falls back to the caption when no help topic is configured; the next line then sets
            ' a fixed topic in any case.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            m_helpTopic = "Polyline Profile"

            ' A hidden window is floated and shown; a visible one keeps its docking position.
            If m_pDockWin.IsVisible = False Then
                m_pDockWin.Dock(esriDockFlags.esriDockFloat)
                m_pDockWin.Show(True)

            End If
        Catch ex As Exception
            If StrComp(ex.Message, CStr(20000), vbTextCompare) <> 0 Then
                MsgBox(Me.GetType.ToString + ", " + ex.ToString, MsgBoxStyle.Information, m_caption)
                ApConfig.Write2Log(Me.GetType.ToString + ", " + ex.ToString, True, t1, True)
            End If
        Finally
            ' Masking with -1 keeps every bit, so the completion entry is logged whenever the
            ' debug level is non-zero.
            If (ApConfigBasic.ProgDebugLevel And -1) <> 0 Then
                ApConfig.Write2Log(Me.GetType.ToString + " completed.", True, t1, True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Occurs when this tool is de-activated
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function Deactivate() As Boolean

        ' With the layer set cleared, a later mouse-up that skips re-verification finds m_apLayers
        ' Nothing, resets both flags and ignores the click, so the next click verifies again.
        m_apLayers = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Handles a click on the map: it resolves the layers, picks the river line under the cursor,
    ''' builds the ordered profile polyline, collects end-point flow items and cross-line elevation
    ''' items per return year, measures their positions along the profile and sends them to the
    ''' form.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim t1 As Long = DateTime.Now.Ticks

        Dim layerBasic As ApLayer
        Dim layerDEM As ApLayer
        Dim featureLayer As IFeatureLayer
        Dim rasterLayer As IRasterLayer
        Dim lineFeatureClass As IFeatureClass
        Dim lineFeatureClass3D As IFeatureClass
        Dim lineFeatureCursor As IFeatureCursor
        Dim lineFeature As IFeature
        Dim pointGeometry As IGeometry
        Dim spatialFilter As ISpatialFilter
        Dim searchTol As Double = -1
        Dim searchTolPixel As Double

        Dim objectID As Integer
        Dim hItFilterName As Hashtable
        Dim filterFeatureList As Hashtable
        Dim selectFeature As IFeature
        Dim lineFeaturesList2D As Hashtable
        Dim lineFeaturesList3D As Hashtable
        Dim lineGeometry As IPolyline = Nothing
        Dim strError As String

        Dim lcx As Integer
        Dim bIsRasterLayer As Boolean
        Dim selectFeatureCursor As IFeatureCursor

        Dim apLayerList As ApLayers
        Dim esriRaster As IRaster
        Dim ApFeatureSelection As IFeatureSelection
        Dim hFeatures As Hashtable
        Dim ApPolylineCopy As IPolyline
        Dim strMsg As String = ""
        Dim sourceIndex As Integer
        Dim targetIndex As Integer
        Dim pApFeatureLinel3D As IFeature = Nothing
        Dim xlineFeatureCur As IFeatureCursor = Nothing
        Dim queryFilterXLine As IQueryFilter
        Dim strQuery As String
        Dim dDistance As Double
        Dim apFltItm As ApFlowItem
        Dim backgroundPolyLine As IPolyline
        Dim dZ As Double
        Dim pointHead As IPoint
        Dim apFltTail As ApFlowItem
        Dim dDistFromUp As Double
        Dim pointXline As IPointCollection
        Dim pointZ As IPointCollection
        Dim apFltItmByRiverID As Dictionary(Of Integer, List(Of ApFlowItem))
        Dim intersectedXLineByRiverID As Dictionary(Of Integer, List(Of ApFlowItem)) = Nothing
        Dim apFltItmRiverID As ApFlowItem = Nothing

        intersectedXLineByRiverID = New Dictionary(Of Integer, List(Of ApFlowItem))
        Dim pointHead45Down As IPoint

        Dim elevation As Double
        Dim bzPaths As Boolean
        Dim bmPaths As Boolean
        Dim ex As System.ApplicationException
        Dim iIndex As Integer
        Try
            Dim mouseCursor As IMouseCursor
            mouseCursor = New MouseCursor
            mouseCursor.SetCursor(2)
            '''''''''''''''''''''''''''''''''''''''''Start tool precessing
            If m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False) = False Then
                strError = CStr(20000)
                ex = New System.ApplicationException(strError)
                Throw ex
            End If
            searchTolPixel = m_doc.SearchTolerance
            ' Shift = 2 calls FindLayers directly, which prompts for layers again even if they
            ' were already verified; otherwise layers are re-verified only when the flag is False.
            If bELayersOk = False OrElse Shift = 2 Then
                'store the current apLayer setup
                If Not m_apLayers Is Nothing Then
                    ' Keeps the previous layer set so it can be put back below if the lookup
                    ' leaves m_apLayers Nothing.
                    apLayerList = m_apLayers
                End If
                If Shift = 2 Then
                    lcx = FindLayers(m_apLayers, 0)
                    If lcx = 0 Then
                        bELayersOk = True
                        bAllLayersOk = True
                    End If
                Else
                    lcx = VerifyLayers()
                End If
                ' Return codes: 0 means all layers were found, 1 is thrown as the silent "20000"
                ' sentinel, and 2 shows a setup message and ends the click.
                If lcx = 2 Then
                    ApConfigBasic.ShowMsg("Layers (River, DEM) needed for river profiling are not properly setup.")
                    Exit Sub
                End If
                If lcx = 1 Then
                    strError = CStr(20000)
                    ex = New System.ApplicationException(strError)
                    Throw ex
                End If
            End If
            If m_apLayers Is Nothing Then
                If Not apLayerList Is Nothing Then
                    m_apLayers = apLayerList
                End If
            End If
            '1.  get all line feature selected
            If m_apLayers Is Nothing Then
                bELayersOk = False
                bAllLayersOk = False
                Exit Sub
            End If
            '' Get line layer
            '' Get raster layer
            layerBasic = m_apLayers.GetApLayerByTagName("Line2Profile")
            ' Layers are resolved by tag name; the XLine layer must be a feature layer, because
            ' its pLayer is cast to IFeatureLayer.
            layerDEM = m_apLayers.GetApLayerByTagName("RawDEM")
            Dim layerXLine As ApLayer = m_apLayers.GetApLayerByTagName(LN_XLine)
            featureLayer = layerBasic.pLayer
            lineFeatureClass = featureLayer.FeatureClass
            lineFeatureClass3D = CType(layerXLine.pLayer, IFeatureLayer).FeatureClass
            rasterLayer = layerDEM.pLayer
            ' With a DEM present, Z values come from the raster; otherwise the line class is
            ' checked for Z geometry, and bzPaths is only set in that branch.
            If Not rasterLayer Is Nothing Then
                bIsRasterLayer = True
                esriRaster = rasterLayer.Raster
            Else
                bIsRasterLayer = False
                ApConfigProfilorAH.CheckFeatureClassZM(lineFeatureClass, bzPaths, bmPaths)
            End If
            If Not bzPaths AndAlso Not bIsRasterLayer Then
                MsgBox("DEM Raster or a 3D line (Polyline wiht Z) is requried for this operation")
                Exit Sub
            End If

            Dim pMxApp As ESRI.ArcGIS.ArcMapUI.IMxApplication = m_app
            Dim pDisplayTrans As ESRI.ArcGIS.Display.IDisplayTransformation = pMxApp.Display.FocusScreen.DisplayTransformation
            ' Converts the click from screen pixels to a map point and buffers it by the document
            ' search tolerance value to form the pick area.
            pointGeometry = CType(pDisplayTrans.ToMapPoint(X, Y), ITopologicalOperator).Buffer(searchTolPixel)
            spatialFilter = New SpatialFilter

            spatialFilter.Geometry = pointGeometry
            spatialFilter.GeometryField = lineFeatureClass.ShapeFieldName
            spatialFilter.SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
            ' Only the first feature the cursor returns is used, so with overlapping lines the
            ' pick depends on cursor order.
            lineFeatureCursor = lineFeatureClass.Search(spatialFilter, False)

            lineFeature = lineFeatureCursor.NextFeature
            If Not lineFeature Is Nothing Then
                ApFeatureSelection = featureLayer
                hItFilterName = New Hashtable
                lineFeaturesList2D = New Hashtable
                filterFeatureList = New Hashtable
                lineFeaturesList3D = New Hashtable
                hFeatures = New Hashtable

                ' Shift = 1 adds the picked line to the layer selection, collects every selected
                ' OID once, and appends the new OID to the click order only if it is not already
                ' there.
                If Shift = 1 Then ' Add selected line and its relatives to Selected List
                    ApFeatureSelection.Add(lineFeature)
                    ApFeatureSelection.SelectionSet.Search(Nothing, False, selectFeatureCursor)
                    selectFeature = selectFeatureCursor.NextFeature
                    Do Until selectFeature Is Nothing
                        If filterFeatureList.ContainsKey(selectFeature.OID) = False Then
                            filterFeatureList.Add(selectFeature.OID, selectFeature)
                            lineFeaturesList2D.Add(selectFeature.OID, -1)
                        End If
                        selectFeature = selectFeatureCursor.NextFeature
                    Loop
                    hItFilterName = filterFeatureList

                    If dRiverSelectOrder Is Nothing Then
                        dRiverSelectOrder = New Dictionary(Of Integer, Integer)
                    End If
                    If dRiverSelectOrder.ContainsValue(lineFeature.OID) = False Then
                        ' Using Count as the key gives the next position: with {0:17, 1:42},
                        ' picking OID 55 adds 2:55, while picking 42 again adds nothing.
                        dRiverSelectOrder.Add(dRiverSelectOrder.Count, lineFeature.OID)
                    End If
                    For Each objectID In dRiverSelectOrder.Keys
                        ' Shapes are rebuilt in click order on every Shift+click, so the profile
                        ' always runs through the lines in the order the user picked them.
                        lineFeature = lineFeatureClass.GetFeature(dRiverSelectOrder(objectID))
                        lineFeaturesList3D.Add(objectID, lineFeature.Shape)
                    Next

                Else 'Shift = 0
                    'reset the selected list to the current one
                    dRiverSelectOrder = New Dictionary(Of Integer, Integer)
                    ' A plain click replaces both the click order and the layer selection with the
                    ' one picked line.
                    dRiverSelectOrder.Add(0, lineFeature.OID)
                    hItFilterName.Add(lineFeature.OID, lineFeature)
                    lineGeometry = CType(lineFeature.Shape, IPolyline)
                    lineFeaturesList3D.Add(0, lineGeometry)

                    ApFeatureSelection.Clear()
                    ApFeatureSelection.Add(lineFeature)
                End If
                ApPolylineCopy = CType(lineFeature.ShapeCopy, IPolyline)
                t1 = DateTime.Now.Ticks()
                hFeatures = New Hashtable
                ' Builds the indexed 3D polylines from the ordered shapes and the DEM into
                ' hFeatures; the profile is computed only when this succeeds.
                If ApConfigProfilorAH.Get3DPolylinesIndex(lineFeaturesList3D, hFeatures, m_progMgr,
                                                          rasterLayer, searchTol,
                                                          False, 100,
                                                          False, Nothing) = True Then

                    ' Produces pointXline and pointZ from the indexed features, with bFrom2To
                    ' setting the direction in which distance is measured.
                    ApConfigProfilorAH.GetLengthPointsIndex(hFeatures, pointXline, pointZ, bFrom2To)

                    strMsg = "GetLengthPointsIndex dt= " &
                        ApConfigBasic.GetDSMsg(t1, -1, 10000000)
                    ApConfigWork.apProgMgr.SetMsg(strMsg)

                    ' The Z point collection is used as the profile polyline, and every position
                    ' below is a distance along it.
                    backgroundPolyLine = pointZ
                    Dim backgroundPolylineLength As Double = backgroundPolyLine.Length

                    ' Debug bit 2 lists the click order as position->OID pairs.
                    If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                        For Each sourceIndex In dRiverSelectOrder.Keys
                            targetIndex = dRiverSelectOrder(sourceIndex)
                            If strMsg = "" Then
                                strMsg = CStr(sourceIndex) & "->" & CStr(targetIndex)
                            Else
                                strMsg = strMsg & vbCrLf & CStr(sourceIndex) & "->" & CStr(targetIndex)
                            End If
                        Next
                        MsgBox(strMsg)
                    End If
                    Dim objItem As ApFlowItem
                    Dim llvlPntsz As List(Of ApFlowItem)

                    Dim llvlXlinePnts As List(Of ApFlowItem) = Nothing
                    ' One list per selected return year, keyed by ReturnYear, which receives
                    ' cross-line elevation points; a duplicate year would make Add throw and abort
                    ' the click through the outer handler.
                    apFltItmByRiverID = New Dictionary(Of Integer, List(Of ApFlowItem))

                    For Each objItem In m_lFlowItems
                        If objItem.Selected = True Then
                            apFltItmByRiverID.Add(objItem.ReturnYear, New List(Of ApFlowItem))
                        End If
                    Next


                    'First pass get the flow values at the ends of each river line
                    'Next pass get the z values where the XLines intersect the river line

                    For Each sourceIndex In dRiverSelectOrder.Keys
                        ' Each river line is handled in its own Try, so a failure on one line is
                        ' reported and the others still run; Finally releases that line's
                        ' cross-line cursor.
                        Try
                            targetIndex = dRiverSelectOrder(sourceIndex)
                            lineFeature = lineFeatureClass.GetFeature(targetIndex)
                            Dim pLine As IPolyline = CType(lineFeature.ShapeCopy, IPolyline)
                            Dim TOPO As ITopologicalOperator = pLine
                            ' The line's HYDROID is stored on the flow items and is also the
                            ' RiverID value used to find its cross-lines.
                            Dim iRiverIDIndex As Integer = ApConfigWork.pApProgMgr.pUtils.GetValue(lineFeature, "HYDROID")
                            Dim pointHead2Tail As IPoint = New ESRI.ArcGIS.Geometry.Point
                            Dim pointTail2Head As IPoint = New ESRI.ArcGIS.Geometry.Point
                            ' The distance is 1/500 of the line length, for example 2 for a
                            ' 1000-unit line; it is passed to shrinkPolyLine, and the start and
                            ' end points of the returned line are where the end flow values are
                            ' placed.
                            dDistance = pLine.Length / 500
                            Dim pLineShrink As IPolyline = ApConfig.shrinkPolyLine(pLine, dDistance, 0)
                            pLineShrink.QueryFromPoint(pointHead2Tail)
                            pLineShrink.QueryToPoint(pointTail2Head)
                            ' Runs over every flow item in m_dApFlowItems, not only the selected
                            ' ones; the shared item's QValue and HydroID are overwritten per line,
                            ' and two clones take the head and tail points so each keeps its own
                            ' BasePoint.
                            For Each iIndex In m_dApFlowItems.Keys
                                Try
                                    apFltItm = m_dApFlowItems(iIndex)
                                    dZ = ApConfigWork.apProgMgr.pUtils.GetValue(lineFeature, apFltItm.QFieldName)
                                    apFltItm.QValue = dZ
                                    apFltItm.HydroID = iRiverIDIndex
                                    If intersectedXLineByRiverID.ContainsKey(iIndex) Then
                                        llvlXlinePnts = intersectedXLineByRiverID(iIndex)
                                    Else
                                        llvlXlinePnts = New List(Of ApFlowItem)
                                        intersectedXLineByRiverID.Add(iIndex, llvlXlinePnts)
                                    End If
                                    apFltItmRiverID = apFltItm.Clone
                                    apFltItmRiverID.BasePoint = pointHead2Tail
                                    llvlXlinePnts.Add(apFltItmRiverID)
                                    apFltItmRiverID = apFltItm.Clone
                                    apFltItmRiverID.BasePoint = pointTail2Head
                                    llvlXlinePnts.Add(apFltItmRiverID)
                                Catch ex3 As Exception

                                End Try

                            Next


                            ' For example, HydroID 305 gives the filter "RiverID=305", matching
                            ' the FN_RiverID field name.
                            strQuery = "RiverID=" & CStr(iRiverIDIndex)
                            queryFilterXLine = New ESRI.ArcGIS.Geodatabase.QueryFilter
                            queryFilterXLine.WhereClause = strQuery
                            xlineFeatureCur = lineFeatureClass3D.Search(queryFilterXLine, False)
                            pApFeatureLinel3D = xlineFeatureCur.NextFeature


                            Do Until pApFeatureLinel3D Is Nothing
                                'do intersection 2d polyine
                                Dim pCol As IPointCollection = ApConfigProfilorAH.PolylineIntersects(pApFeatureLinel3D.ShapeCopy, pLine)
                                If Not pCol Is Nothing Then
                                    pointHead = pCol.Point(0)

                                    ' Only selected return years are filled; the elevation comes
                                    ' from the cross-line field named by ElevationFieldName, and
                                    ' values that do not parse as Double are skipped.
                                    For Each iIndex In apFltItmByRiverID.Keys
                                        Try
                                            llvlPntsz = apFltItmByRiverID(iIndex)
                                            apFltItm = m_dApFlowItems(iIndex)
                                            apFltItm.HydroID = iRiverIDIndex
                                            If Double.TryParse(ApConfigWork.pApProgMgr.pUtils.GetValue(pApFeatureLinel3D,
                                                                                                            apFltItm.ElevationFieldName), elevation) Then
                                                apFltTail = apFltItm.Clone
                                                apFltTail.ZValue = elevation
                                                apFltTail.BasePoint = pointHead
                                                llvlPntsz.Add(apFltTail)
                                            End If
                                        Catch ex5 As Exception
                                            MsgBox(ex5.ToString)
                                        End Try

                                    Next

                                End If
                                pApFeatureLinel3D = xlineFeatureCur.NextFeature
                            Loop
                        Catch ex2 As Exception
                            MsgBox(ex2.ToString)
                        Finally
                            ' Releases the cursor on each pass so each river line's search starts
                            ' clean; the outer Finally handles any cursor left open by an
                            ' exception.
                            If Not xlineFeatureCur Is Nothing Then
                                Runtime.InteropServices.Marshal.ReleaseComObject(xlineFeatureCur)
                                xlineFeatureCur = Nothing
                            End If
                        End Try
                    Next

                    Dim bFromDown As Boolean = False
                    ' An empty profile usually means the pick fell outside the DEM, so the user is
                    ' told which layers to use.
                    If backgroundPolyLine Is Nothing OrElse backgroundPolyLine.IsEmpty Then
                        MsgBox("Click on a line feature in the " & layerBasic.Name &
                               " layer that is inside of raster " & layerDEM.Name)
                        Exit Sub
                    End If

                    backgroundPolylineLength = backgroundPolyLine.Length
                    'Get the position of the XLine points along the profile line
                    For Each iIndex In apFltItmByRiverID.Keys
                        llvlPntsz = apFltItmByRiverID(iIndex)
                        For Each objItem In llvlPntsz
                            pointHead = objItem.BasePoint
                            pointHead45Down = New ESRI.ArcGIS.Geometry.Point
                            backgroundPolyLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pointHead, False, pointHead45Down, dDistance, dDistFromUp, bFromDown)
                            objItem.BasePointPosition = dDistance
                            ' Debug bit 4 draws each cross-line point on the map as a blue circle.
                            If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                                ApConfigWork.apProgMgr.pUtils.AddGraphicPoint(pointHead,
                                                                                   ApConfigWork.apProgMgr.pMap, 6,
                                                                                   New RgbColor With {.Blue = 230, .Red = 20, .Green = 20},
                                                                                   esriSimpleMarkerStyle.esriSMSCircle, "pnt", False)
                            End If
                        Next
                    Next
                    'Get the relative position of the river line end points
                    'on this profile PolyLine
                    For Each iIndex In intersectedXLineByRiverID.Keys
                        llvlXlinePnts = intersectedXLineByRiverID(iIndex)
                        For Each apFltItmRiverID In llvlXlinePnts
                            pointHead45Down = New ESRI.ArcGIS.Geometry.Point
                            backgroundPolyLine.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, apFltItmRiverID.BasePoint, False, pointHead45Down, dDistance, dDistFromUp, bFromDown)
                            apFltItmRiverID.BasePointPosition = dDistance
                        Next
                    Next

                    ' Debug bit 4 also lists year, elevation field, position and Z for every
                    ' collected point.
                    If (ApConfigBasic.ProgDebugLevel And 4) = 4 Then
                        strMsg = ""
                        For Each iIndex In apFltItmByRiverID.Keys

                            llvlPntsz = apFltItmByRiverID(iIndex)
                            For Each objItem In llvlPntsz
                                If strMsg = "" Then
                                    strMsg = iIndex & ":" & objItem.ElevationFieldName & "X:Y=" & objItem.BasePointPosition & ":" & objItem.ZValue
                                Else
                                    strMsg = strMsg & vbCrLf & iIndex & ":" & objItem.ElevationFieldName & "X:Y=" & objItem.BasePointPosition & ":" & objItem.ZValue
                                End If
                            Next

                        Next
                        MsgBox(strMsg)
                    End If


                    ' The form is updated only when the profile has points; otherwise it keeps the
                    ' previous profile.
                    If Not pointXline Is Nothing AndAlso pointXline.PointCount > 0 Then
                        m_frmProfileWin.setPoints(pointXline, pointZ, apFltItmByRiverID, intersectedXLineByRiverID, False)
                    End If
                Else
                    MsgBox("Err in constructing the 3DPolylinesIndex")
                End If

            End If

            ' Refreshes the view so the selection change and any debug graphics appear.
            m_activeview.Refresh()
            If m_pDockWin.IsVisible = False Then
                m_pDockWin.Show(True)
            End If
        Catch ex1 As Exception
            Dim bNOShowEx As Boolean = False
            ' The "20000" sentinel means the user was already informed or the step was cancelled,
            ' so no further dialog or log entry is made.
            If StrComp(ex1.Message, CStr(20000), vbTextCompare) = 0 Then
                bNOShowEx = True
            End If
            If Not ex Is Nothing AndAlso ex.Message = "HANDLEDERR" Then
                bNOShowEx = True
            End If
            If bNOShowEx = False Then
                ApConfigBasic.ShowMsg(ex1.ToString, MsgBoxStyle.Information, m_caption)
                ApConfig.Write2Log(Me.GetType.ToString + ", " + ex1.ToString, True, t1, True)
            End If
        Finally
            ' Cursors are COM objects holding database resources, so they are released here on
            ' both success and failure.
            If Not selectFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(selectFeatureCursor)
                selectFeatureCursor = Nothing
            End If
            If Not lineFeatureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(lineFeatureCursor)
                lineFeatureCursor = Nothing
            End If
            If Not xlineFeatureCur Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(xlineFeatureCur)
                xlineFeatureCur = Nothing
            End If
        End Try
    End Sub

    '' Make sure all the required layers are in the view and added into the request ApLayers list
    Private Function VerifyLayers() As Integer
        Dim t1 As Long = DateTime.Now.Ticks
        Dim bFound As Boolean
        Dim mlcx As Integer
        Try

            ' verify the current view contains all the required layers
            bFound = ApConfig.allLayersOk(m_apLayers, s)
            'if the required layers were not found then activate the user interface to prompt the user
            'to add the required layers to the view.

            If bFound = True Then
                bELayersOk = True
                bAllLayersOk = True
            Else
                ' When the layers are missing, FindLayers is run, which prompts the user; success
                ' sets both flags.
                If bFound = False Then
                    mlcx = FindLayers(m_apLayers, 0)
                    If mlcx = 0 Then
                        bELayersOk = True
                        bAllLayersOk = True
                    End If
                End If
            End If
        Catch ex1 As Exception
            bFound = False
            mlcx = 2
            ApConfig.Write2Log(Me.GetType.ToString + ", " + ex1.ToString, True, t1, True)
        End Try
        Return mlcx
    End Function

    ''' <summary>
    ''' True only when both the Line2Profile tag and the k_ProfileDEM tag resolve to a layer whose
    ''' pLayer is set; any exception gives False.
    ''' </summary>
    Private Function BasicLayersOK(ByVal m_ApLayers As ApLayers) As Boolean
        Dim appLayer As ApLayer
        Dim bExist As Boolean = True
        Try

            appLayer = m_ApLayers.GetApLayerByTagName("Line2Profile")
            If Not appLayer Is Nothing Then
                If appLayer.pLayer Is Nothing Then
                    bExist = False
                End If
            Else
                bExist = False
            End If
            If bExist Then
                appLayer = m_ApLayers.GetApLayerByTagName(k_ProfileDEM)
                If Not appLayer Is Nothing Then
                    If appLayer.pLayer Is Nothing Then
                        bExist = False
                    End If
                Else
                    bExist = False
                End If
            End If
        Catch ex1 As Exception
            bExist = False
        End Try
        Return bExist
    End Function
#End Region

    ''' <summary>
    ''' Reads model names from configuration as "Name,ShortName" pairs separated by semicolons, for
    ''' example "Beckman,B" giving Name Beckman and ShortName B; an entry without a comma throws on
    ''' nModels(1) and is skipped.
    ''' </summary>
    Public Function ConstructModelNames() As List(Of ApFlowModelName)
        Dim strConfigModelnames As String
        strConfigModelnames = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ApProfilorAH.Config"),
                                                                         "ApProfilor", "Models", "", "")
        If strConfigModelnames = "" Then strConfigModelnames = "Beckman,B;Cordes,C;Soenksen,So;HighPermeability,HP;Strahm,St"
        Dim llFlowModelNames As New List(Of ApFlowModelName)
        Dim apFlowModelName As ApFlowModelName
        Dim lstrModels As String() = strConfigModelnames.Split(";")
        Dim nModels As String()
        ' Uses the class field s as the loop variable, so its value changes after each call.
        For Each s In lstrModels
            Try
                nModels = s.Split(",")
                apFlowModelName = New ApFlowModelName With _
                    {
                        .Name = nModels(0),
                        .ShortName = nModels(1)
                    }
                llFlowModelNames.Add(apFlowModelName)

            Catch ex As Exception

            End Try
        Next
        Return llFlowModelNames
    End Function

    ''' <summary>
    ''' Pairs each configured return year with the colour at the same index, for example year 2 with
    ''' (255,0,0) from the defaults, and stores the result in m_lFlowItems as well as returning it.
    ''' </summary>
    Public Function ConstructFlowList() As List(Of ApFlowItem)
        m_lFlowItems = New List(Of ApFlowItem)
        Dim value As String
        Dim strKeysTmp As String()
        Dim strReturnYears As String
        strReturnYears = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ApProfilorAH.Config"),
                                                                "ApProfilor", "ReturnYears", "", "")
        If strReturnYears = "" Then strReturnYears = "2,5,10,50,100,200,500"
        strKeysTmp = strReturnYears.Split(",")
        Dim strKeysColors As String
        strKeysColors = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ApProfilorAH.Config"),
                                                                "ApProfilor", "LineColors", "", "")
        If strKeysColors = "" Then strKeysColors = "255,0,0;250,60,60;170,170,60;170,170,250;60,170,250;130,130,200;120,250,60"
        Dim index As Integer
        Dim lKeys As List(Of Integer) = New List(Of Integer)
        For Each value In strKeysTmp
            ' The implicit string-to-Integer conversion throws on a non-numeric year, which aborts
            ' the whole list; FindLayers then returns 2.
            index = value
            lKeys.Add(index)

        Next
        Dim lColors As List(Of System.Drawing.Color) = New List(Of System.Drawing.Color)
        Dim rgbKeys As String()
        Dim idxRGB As Integer
        Dim idxG As Integer
        Dim idxB As Integer

        Dim color As System.Drawing.Color
        ' An entry with fewer than three parts keeps the values left from the previous entry:
        ' "250,60" after "255,0,0" gives (250,60,0). An unparseable part becomes 20, a value
        ' outside 0-255 becomes 100, and an exception gives (20,20,250).
        For Each s In strKeysColors.Split(";")
            Try
                rgbKeys = s.Split(",")
                If rgbKeys.Length > 0 Then
                    s = rgbKeys(0)
                    If Integer.TryParse(s, idxRGB) = False Then idxRGB = 20
                End If
                If rgbKeys.Length > 1 Then
                    s = rgbKeys(1)
                    If Integer.TryParse(s, idxG) = False Then idxG = 20
                End If
                If rgbKeys.Length > 2 Then
                    s = rgbKeys(2)
                    If Integer.TryParse(s, idxB) = False Then idxB = 20
                End If
                If idxRGB > 255 OrElse idxRGB < 0 Then idxRGB = 100
                If idxG > 255 OrElse idxG < 0 Then idxG = 100
                If idxB > 255 OrElse idxB < 0 Then idxB = 100
            Catch ex As Exception
                idxRGB = 20
                idxG = 20
                idxB = 250
            End Try
            color = System.Drawing.Color.FromArgb(idxRGB, idxG, idxB)
            lColors.Add(color)
        Next


        ' When there are more years than colours, the index lookup throws and the extra years get
        ' (10,10,250); with eight years and seven colours, the eighth gets it.
        For index = 0 To lKeys.Count - 1
            Dim key As Integer
            key = lKeys(index)
            Try
                color = lColors(index)
            Catch ex As Exception

                color = System.Drawing.Color.FromArgb(10, 10, 250)
            End Try

            Dim lItem As ApFlowItem = New ApFlowItem With
                {
                    .ModelName = "",
                    .ReturnYear = key,
                    .LineColor = color
                }
            m_lFlowItems.Add(lItem)
        Next
        Return m_lFlowItems
    End Function

    '' Find all the required layers in the data frame.
    Private Function FindLayers(ByRef m_apLayers As ApLayers, Optional ByVal verbose As Integer = 1) As Integer
        Dim debugLevel As Integer = IIf(ApConfigBasic.ProgDebugLevel = 0, 0, 1)
        Dim lFound As Integer = 0
        Try
            ' Flow items are built only when missing, so choices made earlier in the form carry
            ' over to the next call.
            If m_lFlowItems Is Nothing OrElse m_lFlowItems.Count = 0 Then
                m_lFlowItems = ConstructFlowList()
            End If
            Dim lModelNames As List(Of ApFlowModelName)
            Dim apLayer As ApLayer

            ' lModelNames is declared just above, so the model names are read from configuration
            ' on every call.
            If lModelNames Is Nothing OrElse lModelNames.Count = 0 Then lModelNames = ConstructModelNames()
            Dim layerXMlNode As System.Xml.XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ApProfilorAH.Config"),
                                                                        "ApProfilor", "ApLayers[@TagName='TargetLayers']", "", "")
            If Not layerXMlNode Is Nothing Then
                ' Layers from configuration are all marked as inputs, so FindLayers looks them up
                ' rather than creating them.
                m_apLayers = ApConfigWork.apProgMgr.GetApLayers(layerXMlNode, "TagName")
                For Each apLayer In m_apLayers.Values
                    apLayer.ForInput = True
                Next
            Else
                'Create m_apLayers
                m_apLayers = New ApLayers
                Dim xapLayer As ApLayer

                xapLayer = m_apLayers.Create("Line2Profile", True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.None, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)
                m_apLayers.Add(xapLayer, xapLayer.TagName)
                xapLayer = m_apLayers.Create(LN_XLine, True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.None, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)
                m_apLayers.Add(xapLayer, xapLayer.TagName)
                xapLayer = m_apLayers.Create("RawDEM", True, ApLayer.ApLayerType.RasterLayer, ApLayer.ApLayerCreation.None)
                m_apLayers.Add(xapLayer, xapLayer.TagName)
            End If
            apLayer = m_apLayers.GetApLayerByTagName("RawDEM")
            If Not apLayer Is Nothing Then
                ' The DEM is marked as not allowed to be null, so the layer search requires it.
                apLayer.AllowNull = False
            End If
            Dim initFname As String = ""
            Dim msg As String = "River Z/Q Profiles."
            Dim strHelpFile As String = ApConfig.getExePath & ApConfigProfilorAH.helpFileName

            Dim sConfigFileName As String = m_caption

            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Const iVerifyWhenNull As Integer = 1
            Dim apForm As ApForm = Nothing
            ' verbose is set to 1 whatever the caller passed, so the input form is always built
            ' and shown.
            verbose = 1

            iUseDescName = 1
            If verbose = 0 Then
                apForm = Nothing
            Else
                apForm = New ApProfileInputForm With
                {
                    .lFlowItems = m_lFlowItems,
                    .lModelNames = lModelNames
                }
            End If
            lFound = ApConfig.FindApLayers(m_apLayers, ApConfig.ConfigNodeName("ApProfilorAH.Config"), initFname,
                              msg, strHelpFile, sConfigFileName, iVerify, verbose, nCols,
                              iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, apForm, iVerifyWhenNull)
            If lFound = 0 AndAlso verbose > 0 Then
                Dim inputFrm As ApProfileInputForm = apForm
                Dim strFlowItemsColors As String = ""
                ' The checkbox means "from downstream", so the stored direction is its negation.
                bFrom2To = Not inputFrm.chkFromDownStream.Checked
                m_lFlowItems = inputFrm.lFlowItems
                m_dApFlowItems = New Dictionary(Of Integer, ApFlowItem)
                For Each flowItem As ApFlowItem In m_lFlowItems
                    Try
                        ' Keyed by ReturnYear: a duplicate year makes Add throw, the catch skips
                        ' it, and that item's colour is left out of the saved string.
                        m_dApFlowItems.Add(flowItem.ReturnYear, flowItem)
                        If strFlowItemsColors = "" Then
                            strFlowItemsColors = ApConfigProfilorAH.Color2RGBString(flowItem.LineColor)
                        Else
                            strFlowItemsColors = strFlowItemsColors & ";" & ApConfigProfilorAH.Color2RGBString(flowItem.LineColor)
                        End If
                    Catch ex1 As System.Exception
                    End Try

                Next
                ' Colours are saved back as "r,g,b;..." under LineColors, so the next
                ' ConstructFlowList reads the user's choices.
                ApConfigWork.apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName("ApProfilorAH.Config"),
                                                                    "ApProfilor", "LineColors", strFlowItemsColors, "")
            End If
            Return lFound
        Catch ex As Exception
            Return 2
        End Try
    End Function

End Class
