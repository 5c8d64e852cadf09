Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Imports System.Runtime.InteropServices
Imports System.Drawing

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Imports ESRI.ArcGIS.ArcMapUI

<ComClass(ToolAssignRelatedIdentifier.ClassId, ToolAssignRelatedIdentifier.InterfaceId, ToolAssignRelatedIdentifier.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.ToolAssignRelatedIdentifier")> _
Public NotInheritable Class ToolAssignRelatedIdentifier
    Inherits BaseTool
    Private m_SourceLayer As IFeatureLayer
    Private m_TargetLayer As IFeatureLayer
    Private m_sHelpTopic As String
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMap As IMap
    Private m_pMxDoc As IMxDocument
    Private m_pActiveView As IActiveView

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces produce literal braces, e.g.
        ' HKEY_CLASSES_ROOT\CLSID\{2ecf6b61-d374-45d4-ae3a-88f255b30133}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "2ecf6b61-d374-45d4-ae3a-88f255b30133"
    Public Const InterfaceId As String = "8893187d-b2cc-498d-a647-61af00e3346f"
    Public Const EventsId As String = "ea86edd6-f314-4ffb-bb06-0be817328f72"
#End Region


    Private m_application As IApplication

    Public Sub New()
        Try

            m_category = "Arc Hydro Tools" 'localizable text 
            m_caption = "Assign Related Identifier"   'localizable text 
            m_message = "Left click to select target feature, right click to select source feature and relate"  'localizable text 
            m_toolTip = "Assign Related Identifier"  'localizable text 
            m_name = Me.GetType.Name

            ' The bitmap and cursor are resources named after the class. If either is missing, the
            ' error is only traced and the tool is still built.
            Dim bmpPath As String = Me.GetType.Name & ".bmp"
            m_bitmap = New Bitmap(Me.GetType, bmpPath)
            m_cursor = New System.Windows.Forms.Cursor(Me.GetType, Me.GetType.Name & ".cur")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub
    Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
        ' The tool is enabled only when hosted in ArcMap. A missing hook leaves it at the base
        ' default.
        If hook Is Nothing = False Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If


    End Sub

    Public Overloads Overrides Sub OnClick()
        Dim cApLayers As ApLayers
        Dim sourcefieldName As String, targetFieldName As String

        Dim sMsg As String = ""
        Try
            ' These checks run in order: framework, configuration XML (initialised if not loaded),
            ' then the saved document. Any failure ends the click without choosing layers.
            If ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) = False Then Exit Sub
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            End If
            If apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) = False Then Exit Sub

            ' Bit 2 of the debug level turns on this log entry.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & (ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
            End If

            ' Success falls through to read the layers, a user abort exits silently, and any other
            ' result shows its message if one was set.
            Select Case Me.FindLayersR(cApLayers, sourcefieldName, targetFieldName, sMsg)
                Case mdlGlobal.eTaskReturnStates.cRTN_SUCCESS
                Case mdlGlobal.eTaskReturnStates.cRTN_USERABORT
                    Exit Sub
                Case Else
                    If sMsg <> "" Then ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                    Exit Sub
            End Select

            Dim pApLayer As ApLayer
            pApLayer = cApLayers.GetApLayerByTagName("SOURCELAYER")
            Me.m_SourceLayer = CType(pApLayer.pLayer, IFeatureLayer)
            ' FindField returns -1 when the chosen name is not a field of the layer.
            g_SourceFieldIndex = m_SourceLayer.FeatureClass.FindField(sourcefieldName)

            pApLayer = cApLayers.GetApLayerByTagName("TARGETLAYER")
            Me.m_TargetLayer = CType(pApLayer.pLayer, IFeatureLayer)
            g_TargetFieldIndex = m_TargetLayer.FeatureClass.FindField(targetFieldName)
        Catch ex As Exception
            Me.m_SourceLayer = Nothing
            Me.m_TargetLayer = Nothing
            MsgBox(Me.GetType.ToString & ", " & ex.Message, , m_caption)
        End Try


    End Sub


    ''' <summary>
    ''' Returns 0 on success, 1 when the user cancels and 2 on failure.
    ''' </summary>
    Private Function FindLayersR( _
    ByRef cApLayers As ApLayers, _
    ByRef sourcefieldName As String, _
    ByRef targetFieldName As String, _
    ByRef sMsg As String) As Integer 'return 0,1,2 =success,usercanceled,fail

        Dim pApLayer As ApLayer
        Dim iRet As mdlGlobal.eTaskReturnStates = 0 'default success
        ' This is fixed at 1, so the form below is always created and shown.
        Dim iUseCustForm As Integer = 1
        Dim pFormAR As FormAssignRelatedIdentifier

        Try
            Dim pApp As ApApplication = ApConfigWork.apProgMgr

            If cApLayers Is Nothing Then
                cApLayers = New ESRI.PRIREFEN.ApFramework.ApLayers
            End If
            'use tagname "SOURCELAYER" for getting source Layer
            pApLayer = cApLayers.Create("SOURCELAYER", True, ApLayer.ApLayerType.cGeneric, Nothing, Nothing, esriGeometryType.esriGeometryAny)
            ' The tag names added here must match those looked up in OnClick.
            cApLayers.Add(pApLayer, pApLayer.TagName)
            'use tagname "TARGETLAYER" for getting target Layer
            pApLayer = cApLayers.Create("TARGETLAYER", True, ApLayer.ApLayerType.cGeneric, Nothing, Nothing, esriGeometryType.esriGeometryAny)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            Dim sConfigNode As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpPath As String = ApConfig.getExePath & helpFileName
            Dim iUseDescName As Integer = 1
            Dim pForm As ApForm = Nothing
            If iUseCustForm = 0 Then
                pForm = Nothing
            Else
                pForm = New FormAssignRelatedIdentifier(m_application)
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            iRet = ApConfig.FindApLayers( _
            cApLayers, _
            sConfigNode, _
            sMsg, _
            m_caption, _
            sHelpPath, _
            m_caption, 1, _
            iUseCustForm, _
            1, 5, 100, 60, 0.8, _
            iUseDescName, _
            pForm, 1)

            ' pForm is never Nothing here, since iUseCustForm is 1.
            If pForm.bCancelled Then
                iRet = eTaskReturnStates.cRTN_USERABORT
                Return iRet
            End If
            pFormAR = pForm

            ' The combo boxes hold field names, which OnClick turns into field indices.
            sourcefieldName = pFormAR.cboSourceField.SelectedItem
            targetFieldName = pFormAR.cboTargetField.SelectedItem

        Catch ex As Exception
            iRet = eTaskReturnStates.cRTN_FAIL
            sMsg = "FindLayers,-192 " & ex.Message
        Finally
            pFormAR = Nothing
        End Try

        Return iRet
    End Function


    Public Overloads Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub


    ''' <summary>Occurs when the mouse is moved.</summary>
    ''' <param name="Button">A Button value (in VB6, 1 = left mouse button, 2 = right mouse button, and 4 = middle mouse button</param>
    ''' <param name="Shift">A Shift value (in VB6, bit 1 is the Shift key, bit 2 is the Ctrl key and bit 3 is the Alt key). The bits can be combined so that, for example, a value of 5 indicates that the Shift and Alt keys are both pressed</param>
    ''' <param name="X">An X (horizontal) coordinate. The value is in the units of the display</param>
    ''' <param name="Y">A Y (vertical) coordinate. The value is in the units of the display</param>
    Public Overloads Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
            ' This converts the pixel position to map coordinates for the status bar, e.g. "120,45
            ' MapPoint:512.300,871.025".
            pPoint = CType(apProgMgr.pMap, IActiveView).ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            apProgMgr.SetMsg(CStr(X) & "," & CStr(Y) & " MapPoint:" & Format(pPoint.X, "0.000") & "," & Format(pPoint.Y, "0.000"))
        Catch ex As Exception
            apProgMgr.SetMsg(Me.GetType.ToString & ", " & ex.Message)
        End Try

    End Sub

    ''' <summary>Occurs when the mouse button is released.</summary>
    ''' <param name="Button">A Button value (in VB6, 1 = left mouse button, 2 = right mouse button, and 4 = middle mouse button</param>
    ''' <param name="Shift">A Shift value (in VB6, bit 1 is the Shift key, bit 2 is the Ctrl key and bit 3 is the Alt key). The bits can be combined so that, for example, a value of 5 indicates that the Shift and Alt keys are both pressed</param>
    ''' <param name="X">An X (horizontal) coordinate. The value is in the units of the display</param>
    ''' <param name="Y">A Y (vertical) coordinate. The value is in the units of the display</param>
    Public Overloads Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pSFeatCursor As IFeatureCursor
        Try

            ' Only the left button selects a source feature; right clicks are handled by
            ' OnContextMenu.
            If (Button <> 1) Then
                Exit Sub
            End If

            Dim pActiveview As IActiveView = apProgMgr.pMap
            Dim pMxDoc As IMxDocument = apProgMgr.pMxDoc
            Dim pGeom As IGeometry
            ' The click point is buffered by the document's search tolerance so that point and
            ' line features near the click can be hit, not only features under the exact pixel.
            pGeom = CType(pActiveview.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y), ITopologicalOperator).Buffer(pMxDoc.SearchTolerance)


            ' Both layers are set only by a successful OnClick. Until then, clicks just report
            ' that they are missing.
            If m_SourceLayer Is Nothing Or m_TargetLayer Is Nothing Then
                MsgBox("Layers not set", , m_caption)
                Exit Sub
            End If


            Dim pGeomColl As IGeometryCollection
            pGeomColl = New GeometryBag
            Dim pFeat As IFeature

            ' The bag holds the previous source shape first and then the new one, so its envelope
            ' spans both features.
            If Not g_SourceFeature Is Nothing Then
                pGeomColl.AddGeometry(g_SourceFeature.ShapeCopy)
            End If

            Dim pFeatSel As IFeatureSelection = m_SourceLayer

            ' The view is refreshed before and after clearing so that the old selection highlight
            ' is redrawn away.
            pActiveview.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
            pFeatSel.Clear()
            pActiveview.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)

            Dim pSFilter As ISpatialFilter
            pSFilter = New SpatialFilter
            pSFilter.Geometry = pGeom
            pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            ' New replaces the previous selection, and the last argument limits it to one feature.
            pFeatSel.SelectFeatures(pSFilter, esriSelectionResultEnum.esriSelectionResultNew, True)


            pFeatSel.SelectionSet.Search(Nothing, False, pSFeatCursor)
            pFeat = pSFeatCursor.NextFeature
            ' If nothing is hit, the stored source feature is cleared, so a miss deselects rather
            ' than keeping the old source.
            If Not pFeat Is Nothing Then
                g_SourceFeature = pFeat
                pGeomColl.AddGeometry(pFeat.Shape)
                Dim pCurFeatEnv As IEnvelope = CType(pGeomColl, IGeometry).Envelope

                pActiveview.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
            Else
                g_SourceFeature = Nothing
            End If

        Catch ex As Exception
            apProgMgr.SetMsg(Me.GetType.ToString & ", " & ex.Message)
        Finally
            ' The cursor is released in Finally so the COM object is freed on every exit path,
            ' including errors.
            If Not pSFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pSFeatCursor)
                pSFeatCursor = Nothing
            End If
        End Try

    End Sub
    ''' <summary>Occurs when the user right-clicks the view. Does not apply to the PageLayoutControl or to the GlobeControl.</summary>
    ''' <param name="X">An X (horizontal) coordinate. The value is in the units of the display</param>
    ''' <param name="Y">A Y (vertical) coordinate. The value is in the units of the display</param>
    ''' <returns>true for mouse move events, false for other events</returns>
    Public Overloads Overrides Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean
        Dim pSFeatCursor As IFeatureCursor = Nothing
        Try

            Dim pUtil As New ApUtilsGen

            Dim pMxDoc As IMxDocument = CType(m_application.Document, IMxDocument)

            Dim pGeom As IGeometry
            pGeom = CType(CType(CType(m_application, IMxApplication).Display.FocusScreen, IDisplay).DisplayTransformation.ToMapPoint(X, Y), ITopologicalOperator).Buffer(pMxDoc.SearchTolerance)


            If m_SourceLayer Is Nothing Or m_TargetLayer Is Nothing Then
                MsgBox("Layers not set", , m_caption)
                ' Exit Function returns False here, so the default context menu is not suppressed.
                Exit Function
            End If

            Dim pSFilter As ISpatialFilter
            pSFilter = New SpatialFilter
            pSFilter.Geometry = pGeom
            pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            ' Only the first intersecting target feature is used, even when several lie under the
            ' click.
            pSFeatCursor = m_TargetLayer.Search(pSFilter, False)
            Dim pFeat As IFeature
            pFeat = pSFeatCursor.NextFeature

            If Not pFeat Is Nothing Then
                Dim pMap As IMap = pMxDoc.FocusMap

                pUtil.FlashFeature(pFeat, pMxDoc, 1, 300)

                ' This must be set before the menu pops up, because the menu's command works on
                ' the stored source and target pair.
                g_TargetFeature = pFeat

                Dim pCmdBars As ICommandBars = m_application.Document.CommandBars

                ' A fresh shortcut menu with the single relate command is built on each right
                ' click that hits a target.
                Dim pPopupCmdBar As ICommandBar = pCmdBars.Create("AssignRelatedIdentifierTool", esriCmdBarType.esriCmdBarTypeShortcutMenu)
                Dim pUID As New UID
                Dim pCmdItem(0) As ICommandItem
                pUID.Value = "ESRI.PRIREFEN.ArcHydroTools.CmdAssignRelatedIdentifier"
                pCmdItem(0) = pPopupCmdBar.Add(pUID)
                pPopupCmdBar.Popup(0, 0)
            Else
                g_TargetFeature = Nothing
            End If
            ' Returning True tells the framework the right click was handled, so the default
            ' context menu is not shown.
            Return True


        Catch ex As Exception
            ' The error still returns True, so no default menu appears after the message.
            MsgBox(CStr(Err.Number) & " " & Err.Description(), , m_caption)
            Return True
        Finally
            If Not pSFeatCursor Is Nothing Then
                Marshal.ReleaseComObject(pSFeatCursor)
                pSFeatCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' This drops the stored features and resets the field indices to -1, the FindField value for a
    ''' missing field, so the next activation starts with no stale state.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Try
            If Not g_SourceFeature Is Nothing Then
                Marshal.ReleaseComObject(g_SourceFeature)
                g_SourceFeature = Nothing
            End If
            If Not g_TargetFeature Is Nothing Then
                Marshal.ReleaseComObject(g_TargetFeature)
                g_TargetFeature = Nothing
            End If

            g_SourceFieldIndex = -1
            g_TargetFieldIndex = -1

        Catch ex As Exception
        End Try
        Return MyBase.Deactivate()
    End Function


End Class
