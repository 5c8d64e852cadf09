' Provides an ArcMap tool that starts at a clicked point and follows a line network upstream, at
' each junction taking the incoming line with the largest drainage area. OnClick asks the
' framework for a line layer with FROMNODE, TONODE and DRAINAREA fields, then caches the layer and
' field handles in class fields. OnMouseUp calls OnClick first if nothing is cached yet. It then
' finds the line under the point and walks upstream hop by hop, matching one line's from-node to
' other lines' to-node. It selects that path and zooms to it. Deactivate drops the cached layer,
' so the next trace resolves the layer again.
Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display


Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

'''<summary>
''' <para>This is a tool to trace main flow path from the specified point in the flow direction</para>
'''</summary>
<ComClass(ToolMainPathTracing.ClassId, ToolMainPathTracing.InterfaceId, ToolMainPathTracing.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.ToolMainPathTracing")> _
Public NotInheritable Class ToolMainPathTracing : Inherits BaseTool

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called by regasm at COM registration so that the class is listed in ArcMap's command
    ''' category; UnregisterFunction below undoes it.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Registers the CLSID key built from the class GUID under the MxCommands component
        ' category, which is where ArcMap looks for commands and tools.
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub
#End Region

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class
	' and its COM interfaces. If you change them, existing
	' clients will no longer be able to access the class.
    Public Const ClassId As String = "b18f66d0-d079-4955-92e7-4ce977878b3c" 'Class GUID
    Public Const InterfaceId As String = "2803ae92-3bdc-4405-a82e-b878ad7867ec" 'Interface GUID
    Public Const EventsId As String = "9b7b60d3-6c80-4b86-98f1-745008716b64" 'Event GUID
#End Region

#Region "Private Class Fields"
	Private m_application As IApplication
    ''' <summary>
    ''' Set by OnClick and released by Deactivate; OnMouseUp treats Nothing as "layer not resolved
    ''' yet" and calls OnClick.
    ''' </summary>
    Private m_LineFeatureLayer As IFeatureLayer
    ''' <summary>
    ''' These field handles carry the column index that OnMouseUp uses in every feature.Value read,
    ''' so they are only valid after UpdateFieldsIndex has run in OnClick.
    ''' </summary>
    Private m_DrainAreaApField As ApField
    Private m_FromNodeApField As ApField
    Private m_ToNodeApField As ApField
    ''' <summary>
    ''' Replaced on each mouse-up with the active view's graphics container, which receives the
    ''' highlight element.
    ''' </summary>
    Private m_pGraphCon As IGraphicsContainer
#End Region


#Region "Class Constructor"
    Public Sub New()
        Try

            'base tool category and caption will be used in Desktop Customization dialog box
            m_category = "Arc Hydro Tools" 'localizable text
            m_caption = "Main Flow Path Tracing"
            m_message = "Upstream main flow path tracing from user specified point"
            m_toolTip = "Main Flow Path Tracing" 'localizable text
            m_name = Me.GetType.Name  'unique id, non-localizable (e.g. "MyCategory_MyTool")

            'BaseTool properties

            'Load resources
            Dim bitmapResourceName As String = Me.GetType.Name & ".bmp"
            ' Both images are embedded resources named after the type, such as the type name plus
            ' ".bmp"; a missing resource throws and lands in the Catch.
            m_bitmap = New Bitmap(Me.GetType, bitmapResourceName)
            m_cursor = New System.Windows.Forms.Cursor(Me.GetType, Me.GetType.Name & ".cur")

        Catch ex As Exception
            ' A failure only leaves the images unset; the tool is still created and usable.
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub
#End Region

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' ArcCatalog or other hosts also pass a hook, but the tool stays disabled unless the hook
        ' is ArcMap.
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Loads the shared configuration only once per session; later clicks reuse it.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", String.Empty)
            End If
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")))
            End If

            ' Replaces the resource cursor loaded in the constructor with the standard crosshair.
            m_cursor = System.Windows.Forms.Cursors.Cross

            Dim sMsg As String = ""
            Dim iStatus As Integer
            'find the layers in the map window from top down 

            Dim pApLayers As New ApLayers
            ' 0 means the layer and fields were resolved, 1 means the user cancelled, and any
            ' other value carries an error text in sMsg.
            iStatus = FindLayersR(pApLayers, sMsg)
            If (iStatus <> 0) Then
                If (iStatus = 1) Then 'action was canceled
                    Exit Sub
                Else
                    ApConfigG.ShowMessage(sMsg)
                    Exit Sub 'exit the sub
                End If
            End If


            Dim pApLayer As ApLayer
            'assume that 1st layer in the list has all of the tags needed
            pApLayer = pApLayers.GetApLayerByTagName("Line")
            ' The "Line" tag matches the layer definition created in FindLayersR, so the layer
            ' chosen in the dialog is returned here.
            m_LineFeatureLayer = pApLayer.pLayer
            ' Refreshes the column indexes against the actual feature class; without this, the
            ' .index values read in OnMouseUp would not match the table.
            pApLayer.Fields.UpdateFieldsIndex(m_LineFeatureLayer.FeatureClass)

            m_DrainAreaApField = pApLayer.Fields.GetApFieldByTagName("DRAINAREA")
            m_FromNodeApField = pApLayer.Fields.GetApFieldByTagName("FROMNODE")
            m_ToNodeApField = pApLayer.Fields.GetApFieldByTagName("TONODE")

        Catch ex As Exception
            ApConfigG.ShowMessage(Me.GetType.ToString & ", " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Describes the required layer (tag "Line" with FROMNODE, TONODE and DRAINAREA) and lets the
    ''' framework match it to a map layer, filling cApLayers by reference.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim iStatus As Integer = 0
        Dim pApLayer As ApLayer
        Dim pApField As ApField
        ' With iUseCustForm left at 0, no selection form is built and pApForm stays Nothing.
        Dim iUseCustForm As Integer = 0
        Try
            Dim pApp = ApConfigWork.apProgMgr
            'must have a featurelayer with field added...
            If cApLayers Is Nothing Then cApLayers = New ApLayers()
            ' All three fields use apMustExistDefault, and their tag names are the keys OnClick
            ' later looks up.
            pApLayer = cApLayers.Create("Line", True)
            With pApLayer.Fields
                pApField = .Create("FROMNODE", ApField.ApFieldMustExist.apMustExistDefault)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TONODE", ApField.ApFieldMustExist.apMustExistDefault)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINAREA", ApField.ApFieldMustExist.apMustExistDefault)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' The remaining locals are passed through to FindApLayers as dialog title, help file
            ' and layout settings (one column, 5-unit gap, minimum widths).
            Dim frmTitle As String = m_caption
            Dim sXMLDocPath As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath() & ApConfigAHT.helpFileName
            Dim asTitle As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim pApForm As ApForm = Nothing
            If iUseCustForm = 0 Then
                pApForm = Nothing
            Else
                pApForm = New ApUserForm()
                If (iUseCustForm = 1) Then iUseDescName = 1 Else iUseDescName = 0
            End If
            ' The final status comes straight from the framework; OnClick reads 1 as a cancel.
            iStatus = ApConfig.FindApLayers(cApLayers, sXMLDocPath, sMsg, frmTitle, sHelpFile, asTitle, iVerify, iUseCustForm, _
                                  nCols, iGap, iMinInputWidth, _
                                  iMinLabelWidth, dChar2Width, iUseDescName, pApForm, 1)

        Catch ex As Exception
            ' Status 2 is never the cancel code, so OnClick always shows sMsg for an exception
            ' raised here.
            iStatus = 2
            sMsg = "FindLayers,-192 " + ex.Message
        End Try
        Return iStatus
    End Function

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            ' Converts the pixel position to map units and shows both in the status message, for
            ' example "120,45 MapPoint:5012.250,880.125".
            Dim mouseLocation As ESRI.ArcGIS.Geometry.IPoint = CType(ApConfigWork.apProgMgr.pMap, IActiveView).ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            ApConfigWork.apProgMgr.SetMsg(CStr(X) & "," & CStr(Y) & _
                                                    " MapPoint:" & Format(mouseLocation.X, "0.000") & _
                                                    "," & Format(mouseLocation.Y, "0.000"))
        Catch ex As Exception
            ApConfigWork.apProgMgr.SetMsg(Me.GetType.ToString & ", " & ex.Message)
        End Try

    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pPtFCur As IFeatureCursor = Nothing
        Dim pMainPathF As IFeature = Nothing
        Dim pPolylineFCur As IFeatureCursor = Nothing

        Try
            Dim pActiveView As IActiveView = CType(ApConfigWork.apProgMgr.pMap, IActiveView)
            Dim pScreenDisplay As IScreenDisplay = pActiveView.ScreenDisplay
            Dim pPntMap As IPoint = pScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            ' Every button echoes the point and drops a point graphic, but only the left button
            ' (1) starts a trace.
            ApConfigWork.apProgMgr.SetMsg(CStr(X) & "," & CStr(Y) & " MapPoint:" & Format(pPntMap.X, "0.000") & "," & Format(pPntMap.Y, "0.000"))
            ApConfigWork.apProgMgr.pUtils.AddGraphicPoint(pPntMap, ApConfigWork.apProgMgr.pMap, 6, Nothing, 0, "pnt", True, 0, True)

            Dim pMxDoc As IMxDocument = ApConfig.pDoc
            m_pGraphCon = pActiveView.GraphicsContainer

            If Button = 1 Then
                If m_LineFeatureLayer Is Nothing Then
                    ' Resolves the layer on first use, for example when the tool was activated
                    ' without OnClick having bound a layer.
                    OnClick()
                End If

                'Draw the selected line feature
                Dim pRgbColor As IRgbColor = New RgbColorClass
                pRgbColor.Blue = 0
                pRgbColor.Red = 255
                pRgbColor.Green = 0
                Dim pSimpleLineSymbol As ISimpleLineSymbol = New SimpleLineSymbolClass
                pSimpleLineSymbol.Color = pRgbColor
                pSimpleLineSymbol.Style = esriSimpleLineStyle.esriSLSSolid
                pSimpleLineSymbol.Width = 2

                Dim pPolylineFC As IFeatureClass = m_LineFeatureLayer.FeatureClass

                Dim pSpatialFilter As ISpatialFilter = New SpatialFilterClass
                ' Buffers the click by the document's search tolerance so that lines within that
                ' map distance count as "under the point".
                Dim pGeom As IGeometry = CType(pPntMap, ITopologicalOperator).Buffer(pMxDoc.SearchTolerance)
                pSpatialFilter.Geometry = pGeom
                pSpatialFilter.GeometryField = "SHAPE"
                pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                pPtFCur = pPolylineFC.Search(pSpatialFilter, False)
                Dim pPtF As IFeature = pPtFCur.NextFeature

                ' -999 is the "nothing found" marker tested after the search loop.
                Dim pLineFOID As Long = -999
                Dim pLastDrainArea As Object = Nothing
                If Not pPtF Is Nothing Then
                    pLineFOID = pPtF.OID
                    ' Seeds the comparison with the first hit's drainage area; the loop below
                    ' reads this same feature again, so it compares equal and does not replace
                    ' itself.
                    pLastDrainArea = pPtF.Value(m_DrainAreaApField.index)

                    If IsDBNull(pLastDrainArea) Then
                        MsgBox("DrainArea is not populated in the " & pPolylineFC.AliasName & " feature class with OID= " & CStr(pPtF.OID) & ".", vbOKOnly, "Main Flow Path Tracing")
                        Exit Sub
                    End If
                End If

                Dim pDrainArea As Object
                ' Keeps the hit with the strictly largest DRAINAREA, so ties keep the earlier
                ' feature; with hits of 4.0 and 9.5, the 9.5 line becomes the start line.
                Do Until pPtF Is Nothing
                    pDrainArea = pPtF.Value(m_DrainAreaApField.index)
                    If IsDBNull(pDrainArea) Then
                        MsgBox("DrainArea is not populated in the " & pPolylineFC.AliasName & " feature class with OID= " & CStr(pPtF.OID) & ".", vbOKOnly, "Main Flow Path Tracing")
                        Exit Sub
                    End If
                    If CDbl(pDrainArea) > pLastDrainArea Then
                        pLineFOID = pPtF.OID
                        pLastDrainArea = CDbl(pDrainArea)
                    End If
                    pPtF = pPtFCur.NextFeature
                Loop
                '======================================================
                If Not pPtFCur Is Nothing Then
                    ' Releases the search cursor at once, before the next search opens on the same
                    ' feature class; the Finally block skips it because the variable is cleared.
                    Runtime.InteropServices.Marshal.ReleaseComObject(pPtFCur)
                    pPtFCur = Nothing
                End If

                If pLineFOID = -999 Then
                    MsgBox("No line feature found under the point.", vbOKOnly, "Main Flow Path Tracing")
                    Exit Sub
                End If

                pPtF = pPolylineFC.GetFeature(pLineFOID)
                ' The start line's from-node is its upstream end, so the next lines to visit are
                ' those whose to-node equals this value.
                Dim pToNodeId As Object = pPtF.Value(m_FromNodeApField.index)
                Dim pPolyline As ICurve = pPtF.ShapeCopy

                Dim pQF As IQueryFilter = New QueryFilterClass
                pQF.WhereClause = m_ToNodeApField.Name & " = " & pToNodeId
                pPolylineFCur = pPolylineFC.Search(pQF, False)
                pPtF = pPolylineFCur.NextFeature

                Dim pMaxDrainArea As Object
                pMaxDrainArea = 0
                Dim iCount As Long = 0
                Dim pEnv As IEnvelope = New EnvelopeClass
                ' The zoom envelope starts as the start line's extent and grows by union with each
                ' chosen upstream line.
                pEnv = pPolylineFC.GetFeature(pLineFOID).Extent.Envelope

                Dim pPolylineFSel As IFeatureSelection = CType(m_LineFeatureLayer, IFeatureSelection)
                ' The selection, not the graphic, shows the whole path: it is cleared and then
                ' filled with the start line and one line per hop.
                pPolylineFSel.Clear()
                pPolylineFSel.Add(pPolylineFC.GetFeature(pLineFOID))

                ' Each pass reads one candidate of the current hop; when the cursor is exhausted
                ' the hop's winner is kept and the next hop's query is opened.
                Do Until pPtF Is Nothing
                    iCount = iCount + 1
                    pDrainArea = pPtF.Value(m_DrainAreaApField.index)

                    If IsDBNull(pDrainArea) Then
                        MsgBox("DrainArea is not populated in the " & pPolylineFC.AliasName & " feature class for the feature with OID= " & CStr(pPtF.OID) & ".", vbOKOnly, "Main Flow Path Tracing")
                        ' On a null value the partial selection is cleared, so no incomplete path
                        ' is left highlighted.
                        pPolylineFSel.Clear()
                        pActiveView.Refresh()
                        Exit Sub
                    End If

                    If IsDBNull(pToNodeId) Then
                        MsgBox(m_FromNodeApField.Name & " is not populated in the " & pPolylineFC.AliasName & " feature class for the feature with OID= " & CStr(pPtF.OID) & ".", vbOKOnly, "Main Flow Path Tracing")
                        pPolylineFSel.Clear()
                        pActiveView.Refresh()
                        Exit Sub
                    End If

                    ' The first candidate of a hop sets the baseline; later candidates replace it
                    ' only with a strictly larger DRAINAREA, and the winner's from-node becomes
                    ' the next target.
                    If iCount = 1 Then
                        pMaxDrainArea = CDbl(pDrainArea)
                        pPolyline = pPtF.ShapeCopy
                        pToNodeId = pPtF.Value(m_FromNodeApField.index)
                        pMainPathF = pPtF
                    ElseIf iCount > 1 Then
                        If CDbl(pDrainArea) > pMaxDrainArea Then
                            pToNodeId = pPtF.Value(m_FromNodeApField.index)
                            pMaxDrainArea = CDbl(pDrainArea)
                            pPolyline = pPtF.ShapeCopy
                            pMainPathF = pPtF
                        End If
                    End If
                    pPtF = pPolylineFCur.NextFeature

                    If pPtF Is Nothing Then 'finished one hop connection
                        pPolylineFSel.Add(pMainPathF)
                        pEnv.Union(pMainPathF.Extent.Envelope)
                        Runtime.InteropServices.Marshal.ReleaseComObject(pPolylineFCur)
                        pPolylineFCur = Nothing
                        ' Resets the per-hop counter and maximum, so the next hop's first
                        ' candidate again sets the baseline.
                        iCount = 0
                        pMaxDrainArea = 0

                        If IsDBNull(pToNodeId) Then
                            MsgBox(m_FromNodeApField.Name & " is not populated in the " & pPolylineFC.AliasName & " feature class for the feature with OID= " & CStr(pMainPathF.OID) & ".", vbOKOnly, "Main Flow Path Tracing")
                            pPolylineFSel.Clear()
                            pActiveView.Refresh()
                            Exit Sub
                        End If

                        pQF = New QueryFilterClass
                        pQF.WhereClause = m_ToNodeApField.Name & " = " & pToNodeId
                        pPolylineFCur = pPolylineFC.Search(pQF, False)

                        ' A hop that returns no features leaves pPtF as Nothing and ends the walk,
                        ' which is where the path reaches a line with no upstream neighbour.
                        pPtF = pPolylineFCur.NextFeature
                    End If
                Loop

                If Not pPolylineFCur Is Nothing Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(pPolylineFCur)
                    pPolylineFCur = Nothing
                End If

                ' The red graphic element covers only the clicked start line; the rest of the path
                ' is shown by the selection.
                Dim pLineF As IPolyline = pPolylineFC.GetFeature(pLineFOID).ShapeCopy
                Dim pElement As IElement = ApConfigWork.pApProgMgr.pUtils.CreateLineElement(pLineF, False, pRgbColor, 4)
                m_pGraphCon.AddElement(pElement, 0)

                ' Draws the element straight to the screen display with the red 2-wide symbol, so
                ' it shows before the refresh below.
                pScreenDisplay.ActiveCache = 0
                pScreenDisplay.StartDrawing(pScreenDisplay.hDC, 0)
                pScreenDisplay.SetSymbol(CType(pSimpleLineSymbol, ISymbol))
                pElement.Draw(pScreenDisplay, Nothing)
                pScreenDisplay.FinishDrawing()

                ' Old elements named "MainTraceFeature" are deleted before the new one is named,
                ' so only the latest start line stays highlighted.
                ApConfig.DeleteElementsByName(m_pGraphCon, "MainTraceFeature")
                ApConfig.SetElementName(pElement, "MainTraceFeature")
                ' Expanding by ratio 1.2 widens the path envelope by 20 percent about its centre;
                ' for example, 1000 by 500 map units becomes 1200 by 600.
                pEnv.Expand(1.2, 1.2, True)
                pActiveView.Extent = pEnv
                pActiveView.Refresh()

            End If
        Catch ex As Exception
            ' Errors go to the status message rather than a dialog, so a failed trace does not
            ' interrupt the user.
            ApConfigWork.apProgMgr.SetMsg(Me.GetType.ToString & ", " & ex.Message)
        Finally
            ' Releases any cursor still open after an early Exit Sub or an exception; cursors
            ' already released were set to Nothing and are skipped.
            If Not pPtFCur Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pPtFCur)
                pPtFCur = Nothing
            End If
            If Not pPolylineFCur Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pPolylineFCur)
                pPolylineFCur = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Releasing and clearing the cached layer makes the next mouse-up call OnClick and resolve the
    ''' layer and field indexes again.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        Try
            If Not m_LineFeatureLayer Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(m_LineFeatureLayer)
                m_LineFeatureLayer = Nothing
            End If
        Catch
        Finally
        End Try

        Return MyBase.Deactivate()
    End Function

End Class
