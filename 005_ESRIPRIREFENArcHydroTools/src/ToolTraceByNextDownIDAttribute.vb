' Provides an ArcMap tool that traces a hydro network by matching HydroID and NextDownID values,
' then selects the traced features and their related records. Clicking the tool button opens a
' settings dialog, and its choices (trace layer, related layers, direction, show-all) are stored
' in shared ApConfigAHT fields. Tracing takes its settings from those shared fields, so the dialog
' must run before the first map click, and again after Deactivate clears them. A left click on the
' map finds the feature under the cursor, marks it with a red graphic and hands it to
' TraceFeatures. TraceFeatures calls TraceByIDs for each chosen direction, adds the results to
' layer selections and zooms to them. A shift click reopens the settings dialog instead of
' tracing.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' Exposed to COM under the three identifiers declared below so that ArcMap can create the tool;
''' the ProgId is the name it is registered under.
''' </summary>
<ComClass(ToolTraceByNextDownIDAttribute.ClassId, ToolTraceByNextDownIDAttribute.InterfaceId, ToolTraceByNextDownIDAttribute.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.ToolTraceByNextDownIDAttribute")> _
Public NotInheritable Class ToolTraceByNextDownIDAttribute
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

    ''' <summary>
    ''' COM identities used by the ComClass attribute above; changing any of them registers the tool
    ''' as a different COM class.
    ''' </summary>
    Public Const ClassId As String = "c90514ff-e278-49ce-bfdf-ca444a9aab23"
    Public Const InterfaceId As String = "dff8ae72-333e-40e9-a834-dec60172f486"
    Public Const EventsId As String = "ef6841d4-bec5-41d8-9575-55755faae0e5"

    ''' <summary>
    ''' Set from the hook in OnCreate; OnClick and the trace reach the document and its focus map
    ''' through it.
    ''' </summary>
    Private m_application As IApplication
    Private m_mxDoc As IMxDocument
    ''' <summary>
    ''' Focus map cached by OnClick and by TraceNextDownIDWk. TraceFeatures reads it for layer
    ''' lookup and zooming, and TraceNextDownIDWk clears it in its Finally block once TraceFeatures
    ''' has returned, so TraceFeatures works only while called from inside that method's Try block.
    ''' </summary>
    Private m_pmap As IMap

    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class to the ArcMap command
    ''' category so the tool can be placed on toolbars.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Mirror of RegisterFunction, run on COM unregistration to remove the category entry.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, so for a class GUID g
        ' the key reads HKEY_CLASSES_ROOT\CLSID\{g}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' Sets the category, caption, status message and tooltip that ArcMap shows. It then loads the
    ''' toolbar bitmap and cursor from embedded resources named after the class, e.g.
    ''' ToolTraceByNextDownIDAttribute.bmp and ToolTraceByNextDownIDAttribute.cur.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        'Arc Hydro Tools

        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Trace Nextdown Features" 'localizable text 
            m_message = "Left click to select trace feature, shift left click to change the trace settings" 'localizable text
            m_toolTip = "Trace feature by NextDownID attribute"
            m_name = Me.GetType.Name
            'localizable text 
            Dim bitmapResourceName As String = Me.GetType().Name + ".bmp"
            m_bitmap = New Bitmap(Me.GetType(), bitmapResourceName)
            m_cursor = New System.Windows.Forms.Cursor(Me.GetType(), Me.GetType().Name + ".cur")
        Catch ex As Exception
            ' A missing resource is only written to the trace output, so the tool is still
            ' created, without an image. Because both loads share this Try, a bitmap failure also
            ' skips loading the cursor.
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try

    End Sub

    ''' <summary>
    ''' ArcMap passes its application object as the hook. The tool enables itself only when the hook
    ''' is ArcMap; with a null hook neither the application nor the enabled flag is changed.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then

                m_enabled = True
            Else

                m_enabled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Collects trace settings from the dialog and publishes them through the shared ApConfigAHT
    ''' fields that the click trace reads. It runs both when the tool button is clicked and on a
    ''' shift click in the map.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pForm As FormTraceByNextDownIDAttribute
        Try
            ' Loads the XML configuration only if it has not been loaded yet, so repeated clicks
            ' do not initialise it again.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' Bit 2 of the debug level enables this log entry; e.g. a level of 3 or 6 logs it,
            ' while 1 or 4 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
            End If
            'Get map object
            m_mxDoc = m_application.Document
            m_pmap = m_mxDoc.FocusMap


            pForm = New FormTraceByNextDownIDAttribute(m_application)

            ' The dialog is modal, so the settings below are read only after the user closes it.
            pForm.ShowDialog()
            If pForm Is Nothing Then Exit Sub
            ' On cancel the form is disposed and cleared here, so the Finally block does not
            ' dispose it a second time, and the previously stored shared settings stay in force.
            If pForm.bCancelled Then
                pForm.Dispose()
                pForm = Nothing
                Exit Sub
            End If

            Dim sTraceLayerName As String = pForm.cboNextDownFC.Text

            Dim pFLayer As IFeatureLayer
            ' Looked up by the name shown in the dialog's combo box. If no map layer has that
            ' name, nothing is stored and any earlier settings remain.
            pFLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByName(m_pmap, sTraceLayerName, False)
            If pFLayer Is Nothing Then
                MsgBox("No layer selected for tracing!", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If
            Dim pTraceFC As IFeatureClass = pFLayer.FeatureClass

            ' Maps each related layer name picked in the list to its map layer; TraceFeatures
            ' later looks layers up in it by name when following relationship classes.
            Dim htRelatedLayers As New Hashtable
            Dim sLayerName As String
            Dim pLayer As IFeatureLayer
            For i As Integer = 0 To pForm.lstRelatedLayers.SelectedItems.Count - 1

                sLayerName = CType(pForm.lstRelatedLayers.SelectedItems(i), String)
                ''get related layer
                pLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByName(m_pmap, sLayerName, False)
                ' The layer is passed as found, even when the lookup returned Nothing.
                ApConfigBasic.HashtableAddValue(htRelatedLayers, sLayerName, pLayer, False)
            Next

            ' These shared fields carry the settings to TraceNextDownIDWk and TraceFeatures,
            ' replacing whatever an earlier OnClick stored.
            ApConfigAHT.g_TraceFeatureLayer = pFLayer
            ApConfigAHT.g_htRelatedLayer = htRelatedLayers

            ' The three direction flags come from option buttons. TraceFeatures tests them in the
            ' order upstream, downstream, both, and acts on the first one that is set.
            ApConfigAHT.g_TraceUpstream = pForm.optUpstream.Checked
            ApConfigAHT.g_TraceDownstream = pForm.optDownstream.Checked
            ApConfigAHT.g_TraceBoth = pForm.optBoth.Checked

            ' When false, traced features are not added to the trace layer's selection, though
            ' their related records are still selected.
            ApConfigAHT.g_ShowAll = pForm.radShowAll.Checked


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        Finally
            ' Disposes the dialog on every exit path that reaches here, including after an
            ' exception.
            If Not pForm Is Nothing Then pForm.Dispose()
            pForm = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Left empty because tracing starts on mouse up: a press that is dragged and released
    ''' elsewhere traces at the release point.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

    ''' <summary>
    ''' Shows the cursor's screen position and its map coordinates to three decimals, e.g. 412,230
    ''' MapPoint:1523.400,877.125. Errors go to the same message line rather than being raised.
    ''' </summary>
    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            Dim pMapPt As IPoint = CType(ApConfigWork.apProgMgr.pMap, IActiveView).ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            ApConfigWork.apProgMgr.SetMsg(X & "," & Y & " MapPoint:" & Format(pMapPt.X, "0.000") & "," & Format(pMapPt.Y, "0.000"))

        Catch ex As Exception
            ApConfigWork.apProgMgr.SetMsg(Me.GetType.ToString & ", " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Shift is a bit mask in which 1 means Shift alone is held; Shift with Ctrl gives 3 and does
    ''' not match. It is tested before the button, so a shift click with any button reopens the
    ''' settings, and only a plain left click (button 1) runs a trace.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

        Try
            Dim lret As Integer

            If Shift = 1 Then
                OnClick()
            ElseIf Button = 1 Then
                'All we do now is to run this one point 
                lret = TraceNextDownIDWk(X, Y)

            End If

        Catch ex As Exception
            ApConfigWork.apProgMgr.SetMsg(Me.GetType.ToString & ", " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the trace-layer feature under the clicked screen point, marks it on the map and runs
    ''' TraceFeatures on it. Any error ends in a message box rather than an exception.
    ''' </summary>
    Private Function TraceNextDownIDWk(ByVal m_X As Integer, ByVal m_Y As Integer) As Long
        'Trace by NextDownID

        Dim lRetCode As Long

        Dim pDoc As IMxDocument
        Dim pGeom As IGeometry
        Dim pCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFeature As IFeature
        Dim pSpatialFilter As ISpatialFilter
        Dim pFLayer As IFeatureLayer
        Dim pElem As IElement
        Dim col As IColor
        Dim pLyr As ILayer
        Dim pEnumLyr As IEnumLayer
        Dim pPoint As IPoint

        Try
            Dim pApp As IMxApplication = m_application
            pDoc = m_application.Document
            m_pmap = pDoc.FocusMap

            ' The view comes from the program manager's map, while m_pmap comes from the
            ' document's focus map. The click point is converted into map units through this
            ' view's display transformation.
            Dim pAV As IActiveView = CType(ApConfigWork.apProgMgr.pMap, IActiveView)


            ' get the mapPoint
            pPoint = pAV.ScreenDisplay.DisplayTransformation.ToMapPoint(m_X, m_Y)

            Dim pOverlayGC As IGraphicsContainer
            pOverlayGC = pAV.GraphicsContainer


            ' Passing Nothing as the UID with recursive set to True enumerates every layer,
            ' including those inside group layers.
            pEnumLyr = m_pmap.Layers(Nothing, True)
            pLyr = pEnumLyr.Next

            Do While Not pLyr Is Nothing
                If TypeOf pLyr Is IFeatureLayer Then
                    pFLayer = pLyr
                    ' First pass: every feature layer is made unselectable except the one whose
                    ' name equals the stored trace layer's name.
                    pFLayer.Selectable = False
                    ' Settings must come from OnClick first. With no trace layer stored, reading
                    ' its name throws here and the Catch ends the click with a message.
                    If pLyr.Name = ApConfigAHT.g_TraceFeatureLayer.Name Then
                        pFLayer.Selectable = True
                    End If
                End If


                pLyr = pEnumLyr.Next
            Loop

            ' create a buffer envelope, and use it to select features.
            Dim pTOP As ITopologicalOperator

            ' The point is buffered by the document's search tolerance, so a click near, rather
            ' than exactly on, a line or point still hits it; e.g. a tolerance of 5 map units
            ' gives a circle of radius 5 around the click.
            pTOP = pPoint
            pGeom = pTOP.Buffer(pDoc.SearchTolerance)


            ' Second pass: after it, every feature layer in the map is selectable, whatever its
            ' state before the click.
            pEnumLyr.Reset()
            pLyr = pEnumLyr.Next

            Do While Not pLyr Is Nothing
                If TypeOf pLyr Is IFeatureLayer Then
                    pFLayer = pLyr

                    pFLayer.Selectable = True
                End If
                pLyr = pEnumLyr.Next
            Loop

            ' Selection runs directly on the stored trace layer, and the New result replaces its
            ' previous selection. The final True asks for a single feature, so at most one
            ' intersecting feature is picked.
            Dim pFeatureSel As IFeatureSelection = CType(ApConfigAHT.g_TraceFeatureLayer, IFeatureSelection)
            pSpatialFilter = New SpatialFilter

            pSpatialFilter.Geometry = pGeom
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            pFeatureSel.SelectFeatures(pSpatialFilter, esriSelectionResultEnum.esriSelectionResultNew, True)


            Dim pSelSet As ISelectionSet

            pSelSet = pFeatureSel.SelectionSet
            ' Only the first feature from the selection is traced.
            pSelSet.Search(Nothing, False, pCursor)

            pFeature = pCursor.NextFeature

            If Not pFeature Is Nothing Then
                ' The marker graphic depends on geometry type. Points get a size 10 red marker,
                ' lines and polylines a red solid line of width 4, and polygons a red outline with
                ' a diagonal cross fill. Any other type leaves pElem Nothing, and no graphic is
                ' drawn.
                If pFeature.Shape.GeometryType = esriGeometryType.esriGeometryPoint Then
                    'Mark selected feature
                    col = ApConfigWork.apProgMgr.pUtils.GetRGBColor(255, 0, 0)
                    pElem = ApConfigWork.apProgMgr.pUtils.CreateMarkerElement2(pFeature.Shape, col, 10, 0)

                End If

                If pFeature.Shape.GeometryType = esriGeometryType.esriGeometryLine Then
                    'Mark selected feature
                    Dim eStyle As Short
                    eStyle = 0    ' esriStyle.esriSLSSolid
                    col = ApConfigWork.apProgMgr.pUtils.GetRGBColor(255, 0, 0)
                    pElem = ApConfigWork.apProgMgr.pUtils.CreateLineElement(pFeature.Shape, eStyle, col, 4)
                End If
                If pFeature.Shape.GeometryType = esriGeometryType.esriGeometryPolyline Then
                    'Mark selected feature
                    Dim eStyle As Short
                    eStyle = 0    ' esriStyle.esriSLSSolid
                    col = ApConfigWork.apProgMgr.pUtils.GetRGBColor(255, 0, 0)
                    pElem = ApConfigWork.apProgMgr.pUtils.CreateLineElement(pFeature.Shape, eStyle, col, 4)
                End If
                If pFeature.Shape.GeometryType = esriGeometryType.esriGeometryPolygon Then
                    'Mark selected feature
                    col = ApConfigWork.apProgMgr.pUtils.GetRGBColor(255, 0, 0)
                    pElem = ApConfigWork.apProgMgr.pUtils.CreatePolygonElement(pFeature.Shape, esriSimpleLineStyle.esriSLSSolid, 2, col, esriSimpleFillStyle.esriSFSDiagonalCross, col)
                End If

                ' The new element is added before old ones named TraceFeature are deleted, and it
                ' is named only afterwards. The delete therefore removes the previous mark but not
                ' this one, leaving one TraceFeature graphic.
                If pElem IsNot Nothing Then
                    pOverlayGC.AddElement(pElem, 0)
                    ApConfig.DeleteElementsByName(pOverlayGC, "TraceFeature")
                    ApConfig.SetElementName(pElem, "TraceFeature")
                End If
                pAV.Refresh()

                'init the Split point layer workspace, once and for all.
                Dim pFWS As IWorkspace = CType(ApConfigAHT.g_TraceFeatureLayer.FeatureClass, IDataset).Workspace

                ' The optional split table lives in the same workspace as the trace layer and is
                ' named after the layer plus _FS, e.g. layer Streams gives Streams_FS. When it
                ' comes back as Nothing, the trace follows the HydroID/NextDownID links alone.
                Dim STable As ITable = ApConfigWork.apProgMgr.pUtils.OpenTable(pFWS, ApConfigAHT.g_TraceFeatureLayer.Name & "_FS", "")

                Dim lFeatureIDFld As Long

                If Not STable Is Nothing Then
                    'get FeatureID field.
                    lFeatureIDFld = STable.FindField("FeatureID")
                End If
                Dim lIDFld, lNDIDFld As Integer
                'get fields for ID and NextDown

                lIDFld = pFeature.Fields.FindField("HydroID")
                lNDIDFld = pFeature.Fields.FindField("NextDownID")

                Dim sExMessage As String
                lRetCode = TraceFeatures(ApConfigAHT.g_TraceFeatureLayer, pFeature, lIDFld, lNDIDFld, _
                                STable, lFeatureIDFld, sExMessage)
            Else
                ' Reached when the click hits no trace-layer feature; by then the trace layer's
                ' selection has already been replaced by the empty result.
                MsgBox("No feature from layer " & ApConfigAHT.g_TraceFeatureLayer.Name & " found at the selected location.", MsgBoxStyle.OkOnly, m_caption)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        Finally
            pPoint = Nothing
            pGeom = Nothing

            ' The cursor is released explicitly; the other references are only dropped.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            pFeature = Nothing
            pSpatialFilter = Nothing
            pFLayer = Nothing
            pElem = Nothing
            col = Nothing
            pLyr = Nothing
            pEnumLyr = Nothing
            m_pmap = Nothing
            pDoc = Nothing


        End Try

    End Function

    ''' <summary>
    ''' Runs TraceByIDs in the chosen direction or directions from the clicked feature and adds the
    ''' results to selections. It then selects records linked through relationship classes, zooms to
    ''' everything selected, and lists features whose followed ID value was Null.
    ''' </summary>
    Private Function TraceFeatures(ByVal pFLayer As IFeatureLayer, ByVal pFeature As IFeature, _
                              ByVal lIDFld As Long, ByVal lNDIDFld As Long, ByVal pSplitTable As ITable, ByVal lFeatureIDFld As Long, ByRef exMessage As String) As Integer

        Dim resStr As String
        Dim sNextDownFld As String
        Dim sExMessage As String
        'pFeature is the starting one that user clicked on.

        Dim pFeatureSel As IFeatureSelection
        ' Shared across both directions, so with Both selected it collects the Null-ID object IDs
        ' from the upstream pass and from the downstream pass.
        Dim colNullIDs As dCollection
        Dim setUpstream As ISet
        Dim setDownstream As ISet
        Dim pRelClass As IRelationshipClass
        Dim pEnumRelClass As IEnumRelationshipClass
        Dim pObjs As ISet 'related objects
        Dim pLayerWork As IFeatureLayer
        Dim pStartFeature As IFeature
        Dim pEnvelope As IEnvelope
        Dim pSelFeature As IFeature
        Try
            pFeatureSel = CType(pFLayer, IFeatureSelection)


            colNullIDs = New dCollection
            Dim colSplitIDs As New dCollection

            setUpstream = New ESRI.ArcGIS.esriSystem.SetClass
            setDownstream = New ESRI.ArcGIS.esriSystem.SetClass

            pStartFeature = pFeature

            pEnvelope = New EnvelopeClass
            ' The zoom extent starts as the clicked feature's own envelope and grows, by union,
            ' with every feature added to a selection below.
            pEnvelope = pStartFeature.Extent.Envelope

            ' Only one branch runs, chosen by the first flag that is set. With Both, the method
            ' stops only if both traces returned Nothing; a single failed direction is skipped
            ' later by the Nothing checks.
            If ApConfigAHT.g_TraceUpstream Then
                setUpstream = TraceByIDs(pFeature, lIDFld, lNDIDFld, True, pSplitTable, lFeatureIDFld, colNullIDs)
                If setUpstream Is Nothing Then Exit Function

            ElseIf ApConfigAHT.g_TraceDownstream Then
                setDownstream = TraceByIDs(pFeature, lIDFld, lNDIDFld, False, pSplitTable, lFeatureIDFld, colNullIDs)
                If setDownstream Is Nothing Then Exit Function

            ElseIf ApConfigAHT.g_TraceBoth Then
                setUpstream = TraceByIDs(pFeature, lIDFld, lNDIDFld, True, pSplitTable, lFeatureIDFld, colNullIDs)
                setDownstream = TraceByIDs(pFeature, lIDFld, lNDIDFld, False, pSplitTable, lFeatureIDFld, colNullIDs)
                If setUpstream Is Nothing And setDownstream Is Nothing Then Exit Function

            End If


            Dim lCount As Long
            Dim i As Long


            ' With ShowAll, every traced feature joins the trace layer's selection alongside the
            ' clicked one. Otherwise the sets are still used for the related records below.
            If ApConfigAHT.g_ShowAll Then
                If Not setUpstream Is Nothing Then
                    setUpstream.Reset()
                    lCount = setUpstream.Count


                    ' Count is read before the loop, and Next is called exactly that many times
                    ' after Reset, so the set is walked once from its start.
                    For i = 1 To lCount
                        pSelFeature = setUpstream.Next
                        pFeatureSel.Add(pSelFeature)
                        pEnvelope.Union(pSelFeature.Extent.Envelope)

                    Next
                End If
                If Not setDownstream Is Nothing Then
                    setDownstream.Reset()
                    lCount = setDownstream.Count

                    For i = 1 To lCount
                        pSelFeature = setDownstream.Next
                        pFeatureSel.Add(pSelFeature)
                        pEnvelope.Union(pSelFeature.Extent.Envelope)
                    Next
                End If
            End If

            'Now select features from related table
            If Not ApConfigAHT.g_htRelatedLayer Is Nothing Then
                If ApConfigAHT.g_htRelatedLayer.Count > 0 Then

                    ' Every relationship class that the trace feature class takes part in, in
                    ' either role, is considered.
                    pEnumRelClass = pFLayer.FeatureClass.RelationshipClasses(esriRelRole.esriRelRoleAny)
                    Dim pColOfObj As New Collection

                    pEnumRelClass.Reset()
                    pRelClass = pEnumRelClass.Next
                    Do While Not pRelClass Is Nothing

                        Dim pLayerA As IFeatureLayer
                        ' Both ends of the relationship are matched to map layers by feature class
                        ' alias name. If either end has no layer in the map, bRel stays False and
                        ' the relationship is skipped.
                        pLayerA = ApConfigAHT.ReturnLayerByFeatureClassAliasName(m_pmap, pRelClass.OriginClass.AliasName)
                        Dim pLayerB As IFeatureLayer
                        pLayerB = ApConfigAHT.ReturnLayerByFeatureClassAliasName(m_pmap, pRelClass.DestinationClass.AliasName)

                        ''see if the relationship involves a selected related layer
                        Dim bRel As Boolean = False

                        ''get the name of layerA
                        If Not (pLayerA Is Nothing Or pLayerB Is Nothing) Then
                            ' Both names pass through GetDatasetBaseName with a dot separator and
                            ' are upper-cased before lookup, origin first. The first one found in
                            ' the related-layer table becomes pLayerWork, the layer that receives
                            ' the related selection.
                            Dim sLayer1 As String = UCase(ApConfigWork.GetDatasetBaseName(pLayerA.Name, ".", ""))
                            Dim sLayer2 As String = UCase(ApConfigWork.GetDatasetBaseName(pLayerB.Name, ".", ""))

                            ''if either name is in teh hashtable, then go on
                            pLayerWork = ApConfigBasic.HashtableGetValue(ApConfigAHT.g_htRelatedLayer, sLayer1, Nothing, False)
                            If pLayerWork Is Nothing Then
                                pLayerWork = ApConfigBasic.HashtableGetValue(ApConfigAHT.g_htRelatedLayer, sLayer2, Nothing, False)
                            End If

                            If Not pLayerWork Is Nothing Then
                                bRel = True
                            End If

                        End If


                        If bRel Then
                            ''add upstream features related to starting feature
                            '(which is also in 'setupstream') 
                            pObjs = pRelClass.GetObjectsRelatedToObject(pStartFeature)
                            If Not pObjs Is Nothing Then
                                If pObjs.Count > 0 Then
                                    pFeatureSel = CType(pLayerWork, IFeatureSelection)

                                    pObjs.Reset()

                                    lCount = pObjs.Count
                                    For j As Long = 1 To lCount
                                        pSelFeature = pObjs.Next
                                        pFeatureSel.Add(pSelFeature)
                                        pEnvelope.Union(pSelFeature.Extent.Envelope)
                                    Next
                                End If
                            End If

                            'Now the related features of all the downstream features
                            If Not setDownstream Is Nothing Then
                                If setDownstream.Count > 0 Then
                                    setDownstream.Reset()
                                    lCount = setDownstream.Count
                                    ' The For bound is evaluated once, so reusing lCount for the
                                    ' inner related-object count does not change how many
                                    ' downstream features are visited; the same holds for the
                                    ' upstream loop below.
                                    For i = 1 To lCount

                                        pFeature = setDownstream.Next

                                        pObjs = pRelClass.GetObjectsRelatedToObject(pFeature)
                                        If Not pObjs Is Nothing Then
                                            If pObjs.Count > 0 Then
                                                pFeatureSel = CType(pLayerWork, IFeatureSelection)

                                                pObjs.Reset()

                                                lCount = pObjs.Count
                                                For j As Long = 1 To lCount
                                                    pSelFeature = pObjs.Next
                                                    pFeatureSel.Add(pSelFeature)
                                                    pEnvelope.Union(pSelFeature.Extent.Envelope)
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                            If Not setUpstream Is Nothing Then
                                If setUpstream.Count > 0 Then
                                    setUpstream.Reset()
                                    lCount = setUpstream.Count
                                    For i = 1 To lCount
                                        pFeature = setUpstream.Next
                                        pObjs = pRelClass.GetObjectsRelatedToObject(pFeature)
                                        If Not pObjs Is Nothing Then
                                            If pObjs.Count > 0 Then
                                                pFeatureSel = CType(pLayerWork, IFeatureSelection)

                                                pObjs.Reset()

                                                lCount = pObjs.Count
                                                For j As Long = 1 To lCount
                                                    pSelFeature = pObjs.Next
                                                    pFeatureSel.Add(pSelFeature)
                                                    pEnvelope.Union(pSelFeature.Extent.Envelope)
                                                Next
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                        End If
                        pRelClass = pEnumRelClass.Next
                    Loop
                End If
            End If


            Dim pAV As IActiveView = CType(m_pmap, IActiveView)
            ' With True the factors are ratios, so the extent grows by 20% in each dimension about
            ' its centre; e.g. a 1000 by 500 envelope becomes 1200 by 600.
            pEnvelope.Expand(1.2, 1.2, True)

            pAV.Extent = pEnvelope
            pAV.Refresh()

            ' The label joins the two field names, e.g. HydroID/NextDownID, for the Null report.
            sNextDownFld = pFLayer.FeatureClass.Fields.Field(lIDFld).Name & "/" & pFLayer.FeatureClass.Fields.Field(lNDIDFld).Name
            If colNullIDs.Count > 0 Then
                'no attributes to honor so don't trace
                resStr = "The following ObjectIDs represent features whose " & _
                        sNextDownFld & " values were <Null>" & vbCrLf
                sExMessage = "Some " & sNextDownFld & " values were <Null>, preventing trace operation" & vbCrLf

            Else
                resStr = ""
            End If
            ' Appends the object IDs after the header, separated by spaces, e.g. the header
            ' followed by "12 40 ". With no Nulls, the string stays empty and no box is shown.
            For i = 1 To colNullIDs.Count
                resStr = resStr & colNullIDs(i) & " "
            Next
            If colNullIDs.Count > 0 Then
                ' Without an error, only the Null report sets exMessage, which callers see through
                ' the ByRef argument.
                exMessage = sExMessage
                MsgBox(resStr, MsgBoxStyle.OkOnly, m_caption)
            End If
        Catch ex As Exception
            ' On an error the message is returned through exMessage and shown; selections and zoom
            ' made before the error are left as they are.
            exMessage = ex.Message
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        Finally
            pFeatureSel = Nothing
            colNullIDs = Nothing
            setUpstream = Nothing
            setDownstream = Nothing
            pRelClass = Nothing
            pEnumRelClass = Nothing
            pObjs = Nothing
            pLayerWork = Nothing
            pStartFeature = Nothing
            pEnvelope = Nothing
            pSelFeature = Nothing

        End Try

    End Function

    'TraceByIDs. The basic tracing method, using HydroIDs and NextDownIDs
    'Input:
    '   pRow - The starting feature row
    '   lIDFld - The HydroID field number
    '   lDownIDFld - The NextDownID field number
    '   bUpstream - True means trace upstream; False means trace downstream
    '   pSplitTable - The SplitPoint table (if split points exist)
    '   lFeatureIDFld - The FeatureID (table) field
    'Output:
    '   colNullIDs - In this collection tell which OIDs have Null ID values
    Public Function TraceByIDs(ByVal pRow As IRow, ByVal lIDFld As Long, _
                            ByVal lDownIDFld As Long, ByVal bUpstream As Boolean, _
                            ByVal pSplitTable As ITable, _
                            ByVal lFeatureIDFld As Long, _
                            Optional ByVal colNullIDs As dCollection = Nothing) As ESRI.ArcGIS.esriSystem.ISet

        ' Walks the network breadth-first from the starting row. Each row taken from the work
        ' queue is queried for its neighbours, which are added to the result set and queued. Rows
        ' already processed are skipped, so loops in the ID links do not repeat forever. The
        ' starting row enters the result only if some search finds it.
        Dim pSet As ISet
        Dim pTable As ITable
        Dim pFRow As IRow
        Dim pSearchCursor As ICursor
        Dim pSplitCursor As ICursor
        Dim pSearchOn As IQueryFilter
        Dim colDone As List(Of Integer)
        Dim lSplitIDFld As Long

        Try

            pSet = New ESRI.ArcGIS.esriSystem.SetClass
            ' A Nothing start returns Nothing, the same value callers get after an exception, and
            ' TraceFeatures treats both as a failed trace.
            If pRow Is Nothing Then
                TraceByIDs = Nothing
                Exit Function
            End If

            pTable = pRow.Table
            Dim pRSQ As IQueryFilter

            Dim i As Integer
            Dim vID As Object
            Dim vFeatureID As Object
            Dim eFieldType As esriFieldType 'for current field
            Dim sField As String
            Dim sNextDownFld As String
            Dim sFeatureIDFld As String


            colDone = New List(Of Integer) ' Collection : Integer
            Dim colStart As New List(Of Integer) ' Collection : Integer
            Dim colToDo As New List(Of Integer) ' Collection : Integer
            Dim pOID As Long

            ' The HydroID position is kept here because lIDFld is switched to NextDownID for
            ' downstream traces, while split lookups still match on HydroID.
            Dim lOrigIDFld As Long = lIDFld
            ' Upstream finds rows whose NextDownID equals the current row's HydroID, the features
            ' draining into it. Downstream switches lIDFld to NextDownID and finds rows whose
            ' HydroID equals that value. E.g. for a row with HydroID 7 and NextDownID 9, upstream
            ' searches NextDownID = 7 and downstream searches HydroID = 9.
            If bUpstream Then
                sField = pTable.Fields.Field(lDownIDFld).Name
                eFieldType = pTable.Fields.Field(lDownIDFld).Type
                lIDFld = lIDFld
                'Here we have to do a concatenation
                sNextDownFld = "NEXTDOWNID"
                sFeatureIDFld = "FEATUREID"

            Else
                sField = pTable.Fields.Field(lIDFld).Name
                eFieldType = pTable.Fields.Field(lIDFld).Type
                lIDFld = lDownIDFld
                'Here we have to do a concatenation
                sNextDownFld = "FEATUREID"
                sFeatureIDFld = "NEXTDOWNID"
            End If

            ' The split table is searched on one column and read from the other: upstream matches
            ' NEXTDOWNID and reads FEATUREID, while downstream matches FEATUREID and reads
            ' NEXTDOWNID. The value read is then looked up as HYDROID in the traced table.
            If Not pSplitTable Is Nothing Then
                lSplitIDFld = pSplitTable.FindField(sFeatureIDFld)
            End If

            ' colToDo is the work queue of object IDs still to visit, and colDone holds those
            ' already processed; colStart only fixes the loop bound at 0.
            colStart.Add(pRow.OID)
            colToDo.Add(pRow.OID)


            If colNullIDs Is Nothing Then colNullIDs = New dCollection

            Dim vSplitID As Object
            ' VB evaluates the bound once, so a bound of 0 would allow a single pass. Decrementing
            ' i after each RemoveAt sets it to -1, and Next returns it to 0, so the loop always
            ' takes colToDo(0) until the queue is empty. E.g. start 5: [5], visit 5 and append 7
            ' and 8, giving [7, 8], then visit 7, and so on.
            For i = 0 To colStart.Count - 1

                pOID = colToDo(i)

                ' A row already processed is skipped but still removed from the queue. The queue
                ' only rejects IDs it currently holds, so an ID can be queued again after it is
                ' done.
                If colDone.Contains(pOID) = False Then
                    pRow = pTable.GetRow(pOID)
                    ' A Null in the value being followed (HydroID upstream, NextDownID downstream)
                    ' stops the walk at this row, and its object ID is recorded once in
                    ' colNullIDs.
                    If Not IsDBNull(pRow.Value(lIDFld)) Then
                        vID = pRow.Value(lIDFld)
                        pSearchOn = New QueryFilter
                        ' Quoting follows the type of the searched field. Strings are wrapped in
                        ' single quotes with embedded quotes doubled, e.g. A'B becomes 'A''B',
                        ' while other types are inserted as they are.
                        If eFieldType = esriFieldType.esriFieldTypeString Then
                            pSearchOn.WhereClause = sField & " = '" & Replace(CStr(vID), "'", "''") & "'"
                        Else
                            pSearchOn.WhereClause = sField & " = " & vID
                        End If

                        If Not pSplitTable Is Nothing Then
                            ' Split rows are matched on the row's HydroID, whatever the direction.
                            vFeatureID = pRow.Value(lOrigIDFld)
                            'get a search cursor on HydroID
                            pRSQ = New QueryFilter
                            ' Here quoting follows the runtime type of the HydroID value rather
                            ' than a field type.
                            If TypeOf vFeatureID Is String Then
                                pRSQ.WhereClause = sNextDownFld & " = '" & Replace(CStr(vFeatureID), "'", "''") & "'"
                            Else
                                pRSQ.WhereClause = sNextDownFld & " = " & vFeatureID
                            End If
                            pSplitCursor = pSplitTable.Search(pRSQ, False)


                            Dim pSplitRow As IRow
                            pSplitRow = pSplitCursor.NextRow
                            Do Until pSplitRow Is Nothing

                                vSplitID = pSplitRow.Value(lSplitIDFld)

                                If Not IsDBNull(vSplitID) Then
                                    'now, we basically need to redo this whole thing!!
                                    'for the case when all junctions have been tagged with the velvatec id from the splitpoint shapefile.
                                    pRSQ = New QueryFilter
                                    If TypeOf vSplitID Is String Then
                                        pRSQ.WhereClause = "HYDROID" & " = '" & Replace(CStr(vSplitID), "'", "''") & "'"
                                    Else
                                        pRSQ.WhereClause = "HYDROID" & " = " & vSplitID
                                    End If
                                    pSearchCursor = pTable.Search(pRSQ, False)

                                    'do this while pFRow is not nothing
                                    pFRow = pSearchCursor.NextRow
                                    While Not pFRow Is Nothing

                                        ' Rows reached through split points join the result and
                                        ' the queue exactly like rows found by the ID search
                                        ' below.
                                        pSet.Add(pFRow)
                                        If Not colToDo.Contains(pFRow.OID) Then
                                            colToDo.Add(pFRow.OID)
                                        End If

                                        pFRow = pSearchCursor.NextRow
                                    End While
                                    Marshal.ReleaseComObject(pSearchCursor)
                                    pSearchCursor = Nothing
                                End If

                                pSplitRow = pSplitCursor.NextRow
                            Loop
                            If Not pSplitCursor Is Nothing Then
                                Marshal.ReleaseComObject(pSplitCursor)
                                pSplitCursor = Nothing
                            End If
                        End If

                        pSearchCursor = pTable.Search(pSearchOn, False)

                        pFRow = pSearchCursor.NextRow
                        While Not pFRow Is Nothing
                            pSet.Add(pFRow)


                            If Not colToDo.Contains(pFRow.OID) Then
                                colToDo.Add(pFRow.OID)
                            End If
                            pFRow = pSearchCursor.NextRow

                        End While
                        If Not pSearchCursor Is Nothing Then
                            Marshal.ReleaseComObject(pSearchCursor)
                            pSearchCursor = Nothing
                        End If
                    Else
                        If colNullIDs.ReturnKeys.Contains(pRow.OID) = False Then
                            colNullIDs.Add(pRow.OID, pRow.OID)
                        End If
                    End If
                    colDone.Add(pRow.OID)
                End If
                colToDo.RemoveAt(i)
                i = i - 1
                If colToDo.Count = 0 Then Exit For
            Next

            ' The function result keeps the set, and clearing pSet in Finally only drops the local
            ' reference. After an exception the result stays Nothing.
            TraceByIDs = pSet

            'catch exceptions and returnnothing if there are any errors
        Catch ex As Exception
            ' The error is shown here, so callers get Nothing instead of an exception.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        Finally
            'Release COM objects
            pTable = Nothing
            pFRow = Nothing

            If Not pSearchCursor Is Nothing Then
                Marshal.ReleaseComObject(pSearchCursor)
                pSearchCursor = Nothing
            End If

            If Not pSplitCursor Is Nothing Then
                Marshal.ReleaseComObject(pSplitCursor)
                pSplitCursor = Nothing
            End If

            If Not pSearchOn Is Nothing Then
                Marshal.ReleaseComObject(pSearchOn)
                pSearchOn = Nothing
            End If

            colDone = Nothing
            pSet = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Runs when another tool takes over. It releases the stored trace layer and empties the
    ''' related-layer table, so tracing needs OnClick again. Errors during release are ignored, and
    ''' the base result is returned in every case.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Try
            'release COM objects if they are not released yet.
            If Not ApConfigAHT.g_TraceFeatureLayer Is Nothing Then
                Marshal.ReleaseComObject(ApConfigAHT.g_TraceFeatureLayer)
                ApConfigAHT.g_TraceFeatureLayer = Nothing
            End If

            If Not ApConfigAHT.g_htRelatedLayer Is Nothing Then
                ApConfigAHT.g_htRelatedLayer.Clear()
                ApConfigAHT.g_htRelatedLayer = Nothing
            End If

        Catch ex As Exception

        End Try

        Return MyBase.Deactivate
    End Function


End Class
