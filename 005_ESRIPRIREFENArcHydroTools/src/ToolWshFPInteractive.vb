' Adds an ArcMap tool that traces a flow path from a clicked point and saves it as the longest
' flow path of the drainage area that contains the point. OnClick loads the ArcHydroTools
' configuration once and checks for a Spatial Analyst license. OnMouseMove reports coordinates on
' the status bar. OnMouseUp converts the click to a map point, resolves the DrainageArea,
' FlowDirGrid and LongestFlowPath layers through FindLayersR, and passes them to
' ToolWshFPInteractiveWk. That function traces, clips, previews and stores the path, then assigns
' HydroIDs. It returns 0 on success, 20000 when the user declines the preview and 20003 with
' errmessage on failure, and every method shares the map and utilities held by
' ApConfigWork.apProgMgr.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework

<ClassInterface(ClassInterfaceType.None)> _
<Guid("43ef3cef-914d-4b9b-a9c0-8861f510b2a6")> _
<ProgId("ESRI.PRIREFEN.ArcHydroTools.ToolWshFPInteractive")> _
Public NotInheritable Class ToolWshFPInteractive
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "43ef3cef-914d-4b9b-a9c0-8861f510b2a6"
    Public Const InterfaceId As String = "da41890a-6240-40e9-9d03-094abfe1d14c"
    Public Const EventsId As String = "9b1a8d32-c841-4175-95b4-b17df516d5ed"
#End Region
    Private m_application As IApplication

#Region "Component Category Registration"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string are escapes that produce literal braces, so the
        ' key ends in the form CLSID\{guid}, which is the key MxCommands registers the tool under.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region


    Public Sub New()
        Try
            'm_Category will define the category name in customization UI
            m_category = "Arc Hydro Tools"
            'm_caption will define the menu name or tooltip name in customization UI
            m_caption = "Interactive Flow Path Tracing"
            'm_message define the hint on the status bar
            m_message = "Interactive flow path tracing from user specified point"
            'm_toolTip define the tooptip name 
            m_toolTip = "Interactive Flow Path Tracing"
            ' The bitmap and cursor are read from embedded resources named after the class, such
            ' as "ToolWshFPInteractive.bmp". If either is missing, the exception is only traced,
            ' so construction still succeeds.
            m_name = Me.GetType.Name
            Dim str As String
            str = Me.GetType.Name + ".bmp"
            'toolbar bitmap resource name  
            m_bitmap = New System.Drawing.Bitmap(Me.GetType, str)
            m_cursor = New System.Windows.Forms.Cursor(Me.GetType, Me.GetType.Name + ".cur") 'the cursor is used
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The hook is kept because OnClick passes it to ApConfig.init when the configuration
            ' is loaded. The tool is enabled only when the hook is an ArcMap application.
            m_application = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim sErr As String
        Try
            ' The configuration is loaded lazily on the first click and reused afterwards, because
            ' XMLLoaded is checked before each init.
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' Bit 2 of ProgDebugLevel is tested with a bitwise And, so any debug level with that
            ' bit set writes this log line.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType().ToString + " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)

            ' CheckSpatialAnalystLicense reports problems only through the ByRef sErr. A non-empty
            ' message stops here, before the cross cursor is set, because the cost path trace
            ' needs Spatial Analyst.
            RasterHelper.CheckSpatialAnalystLicense(sErr)
            If sErr <> "" Then
                MsgBox(sErr, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            m_cursor = System.Windows.Forms.Cursors.Cross
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pmappoint As IPoint
        Dim pactiveview As IActiveView

        Try
            'transforms the coordinates from screen pixels to map units.                
            pactiveview = ApConfigWork.apProgMgr.pMap
            ' The same pixel-to-map conversion as in OnMouseUp. Errors go to the status bar
            ' instead of a dialog because this event fires continuously while the mouse moves.
            pmappoint = pactiveview.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            ' The status text looks like "120,45 MapPoint:5012.250,871.004", with the map
            ' coordinates rounded to three decimals.
            ApConfigWork.apProgMgr.SetMsg(CStr(X) & "," & CStr(Y) & " MapPoint:" & Format(pmappoint.X, "0.000") & "," & Format(pmappoint.Y, "0.000"))
        Catch e As Exception
            ApConfigWork.apProgMgr.SetMsg(Me.GetType.ToString + ", " + e.Message)
        End Try
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pmappoint As IPoint
        Dim pactiveview As IActiveView
        Dim cApLayers As ApLayers
        Dim iMsg As Integer
        Dim smsg As String
        Dim ltOutDrainID As Long
        Dim strErrStr As String

        Try
            'transforms the coordinates from screen pixels to map units.                
            pactiveview = ApConfigWork.apProgMgr.pMap
            pmappoint = pactiveview.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            ApConfigWork.apProgMgr.SetMsg(CStr(X) & "," & CStr(Y) & " MapPoint:" & Format(pmappoint.X, "0.000") & "," & Format(pmappoint.Y, "0.000"))

            'create a map point graphic
            ApConfigWork.apProgMgr.pUtils.AddGraphicPoint(pmappoint, ApConfigWork.apProgMgr.pMap, 6, Nothing, 0, "pnt", True, 0, True)

            'prepare the needed layers in the ApLayers class
            cApLayers = New ApLayers
            ' A fresh ApLayers is built on every click, so layer selection is resolved again each
            ' time. A result of 1 means cancelled, 0 means layers found, and any other value means
            ' sMsg explains the failure.
            iMsg = FindLayersR(cApLayers, smsg)
            Select Case iMsg
                Case 1 'canceled
                    'nothing
                Case 0 'done
                    ' strErrStr starts as Nothing, which VB compares equal to "". A non-zero
                    ' result without a message therefore falls back to the generic error text.
                    ltOutDrainID = ToolWshFPInteractiveWk(cApLayers, pmappoint, m_caption, strErrStr)
                    ' 20000 is returned only when the user answers No to the preview prompt, so
                    ' that case shows no message.
                    If ltOutDrainID = 20000 Then ' canceled do nothing

                    Else
                        If ltOutDrainID <> 0 Then ' may not be a problem
                            If strErrStr = "" Then
                                MsgBox("Error occurred while generating interactive flow Path!", MsgBoxStyle.Information, m_caption)
                            Else
                                MsgBox(strErrStr, MsgBoxStyle.Information, m_caption)
                            End If

                        End If
                    End If
                Case Else
                    ApConfigG.ShowMessage(smsg, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1L) 'FindLayers
            End Select
        Catch e As Exception
            ApConfigWork.apProgMgr.SetMsg(Me.GetType.ToString + ", " + e.Message)
        End Try
    End Sub
#Region "FindLayersR"

    ''' <summary>
    ''' Returns the status from ApConfig.FindApLayers, or 2 when an exception is thrown. On return,
    ''' cApLayers holds the three tagged layers that ToolWshFPInteractiveWk looks up by tag name.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim iRetVal As Integer = 0

        Dim pApLayer As ApLayer
        Dim iUseCustForm As Integer = 0
        Dim pApField As ApField
        Dim pApFields As ApFields

        Try

            If ApConfigWork.apProgMgr Is Nothing Then

            End If

            ' cApLayers is ByRef, so a Nothing argument is replaced and the caller receives the
            ' new collection.
            If cApLayers Is Nothing Then cApLayers = New ApLayers()

            ' DrainageArea is required and must already have a HYDROID field. The worker reads
            ' that field to find the drainage identifier.
            pApLayer = cApLayers.Create("DrainageArea", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistTrue)
            pApFields.Add(pApField, pApField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' FlowDirGrid needs no fields; only its raster is used, as the input to the cost path
            ' trace.
            pApLayer = cApLayers.Create("FlowDirGrid", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' Unlike the other two layers, this one is passed False and the ApplyDefinedSchema
            ' creation mode. Its DRAINID field is marked CreateWithTagName rather than MustExist.
            pApLayer = cApLayers.Create("LongestFlowPath", False, ApLayer.ApLayerType.ApLayerType_FEATURELAY, ApLayer.ApLayerCreation.ApLayerCreation_ApplyDefinedSchema)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.ApFieldMustExistCreateWithTagName)
            pApFields.Add(pApField, pApField.TagName) 'use a predefined field by tag name - DRAINID defined in Layerconfig.xml

            cApLayers.Add(pApLayer, pApLayer.TagName)

            'set parameters for showing the formFindLayers
            Dim sTitle As String = m_caption
            Dim sXMLfile As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sHelpnamespace As String = m_caption
            Dim iVerify As Integer = 0
            'User form only - the class name can be different for different application.
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim pApForm As ApForm = Nothing
            If iUseCustForm = 0 Then 'not shown
                pApForm = Nothing
            Else '
                pApForm = New ApUserForm
                If iUseCustForm = 1 Then 'vbb cache shown
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If
            'Find the ApLayer
            iRetVal = ApConfig.FindApLayers(cApLayers, sXMLfile, sMsg, sTitle, sHelpFile, sHelpnamespace, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pApForm, 1)
        Catch ex As Exception
            ' A value of 2 falls into OnMouseUp's Case Else, which shows sMsg to the user.
            iRetVal = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return iRetVal
    End Function

#End Region

    ''' <summary>
    ''' Turns a clicked point into a stored longest flow path feature. Every failure returns 20003
    ''' and sets errmessage, and the Finally block removes the temporary graphics on every exit
    ''' path.
    ''' </summary>
    Function ToolWshFPInteractiveWk( _
                ByVal apLayers As ApFramework.ApLayers, _
                ByVal ppoint As ESRI.ArcGIS.Geometry.IPoint, _
                ByVal title As String, _
                ByRef errmessage As String) As Long
        Dim pTraceGeoemtry As IGeometryCollection
        Dim pInputGeoDs As IGeoDataset
        Dim pDrainageAreaApLayer As ApLayer
        Dim pDraiangeAreaFC As IFeatureClass
        Dim pLongestFPLayer As ApFramework.ApLayer = Nothing
        Dim pLongestFPFeatureLayer As IFeatureLayer
        Dim pLongestFPFC As IFeatureClass
        Dim pDrainageApField As ApField
        Dim pLongestFPApField As ApField
        Dim lDrainageAreaHydroIDIdx As Integer
        Dim lLongestFPHydroIDIdx As Integer
        Dim pGPUtilies As IGPUtilities2
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pQueryFilter As IQueryFilter
        Dim pFeature As IFeature
        Dim pSpatialFilter As ISpatialFilter
        Dim pDisplayTransformation As IDisplayTransformation
        Dim pGraphicsContainer As IGraphicsContainer
        Dim dCellSize As Double
        Dim pHydroIDValue As Object
        Dim pNewFeature As IFeature
        Dim pCurve As ICurve
        Dim pGeometry As IGeometry
        Dim pEnvelop As IEnvelope
        Dim args As ESRI.ArcGIS.esriSystem.IVariantArray
        Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
        Dim bEditOpen As Boolean = False

        Try
            pGPUtilies = New GPUtilitiesClass
            ' The cast fails if the FlowDirGrid layer is not a raster layer. That exception is
            ' caught below and returned as 20003.
            pInputGeoDs = CType(apLayers.GetApLayerByTagName("FlowDirGrid").pLayer, IRasterLayer).Raster

            'prepare the required layers
            pDrainageAreaApLayer = apLayers.GetApLayerByTagName("DrainageArea")
            pDraiangeAreaFC = CType(pDrainageAreaApLayer.pLayer, IFeatureLayer).FeatureClass
            pLongestFPLayer = apLayers.GetApLayerByTagName("LongestFlowPath")
            pLongestFPFeatureLayer = pLongestFPLayer.pLayer
            pLongestFPFC = pLongestFPFeatureLayer.FeatureClass
            pDrainageApField = pDrainageAreaApLayer.Fields.GetApFieldByTagName("HYDROID")
            pLongestFPApField = pLongestFPLayer.Fields.GetApFieldByTagName("DRAINID")
            ' These field indices are resolved once here and reused to read HYDROID from the
            ' drainage polygon and write DRAINID on the new path.
            lDrainageAreaHydroIDIdx = pDraiangeAreaFC.FindField(pDrainageApField.Name)
            lLongestFPHydroIDIdx = pLongestFPFC.FindField(pLongestFPApField.Name)

            'start trace
            pDisplayTransformation = ApConfigWork.apProgMgr.pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation
            pGraphicsContainer = ApConfigWork.apProgMgr.pMxDoc.ActiveView.GraphicsContainer

            'get the one polygon intersects with the mappoint
            'create and assign the filterspatial
            pSpatialFilter = New SpatialFilter
            pSpatialFilter.Geometry = ppoint
            pSpatialFilter.GeometryField = pDraiangeAreaFC.ShapeFieldName
            pSpatialFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

            ' Exactly one drainage polygon must intersect the point. Zero or several polygons end
            ' with 20003 before any trace, so the later clip uses a single area.
            If pDraiangeAreaFC.FeatureCount(pSpatialFilter) = 0 Then
                errmessage = "No drainage area found for the clicked point!"
                ToolWshFPInteractiveWk = 20003
                Exit Function
            End If

            If pDraiangeAreaFC.FeatureCount(pSpatialFilter) > 1 Then
                errmessage = "More than one drainage area found for the clicked point. Click only one area and try again!"
                ToolWshFPInteractiveWk = 20003
                Exit Function
            End If

            ' The cursor is non-recycling, so pFeature stays valid after the cursor is released
            ' here. The variable is then free for the delete loop further down.
            pFeatureCursor = pDraiangeAreaFC.Search(pSpatialFilter, False)
            pFeature = pFeatureCursor.NextFeature
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            'get the flowpath from the map point via cost path tracing
            ApConfigWork.apProgMgr.pUtils.SetAnalysisEnvironment(pInputGeoDs, Nothing)

            Dim pDistanceOp As IDistanceOp = New RasterDistanceOp
            Dim pMP As IPointCollection = New Multipoint
            pMP.AddPoint(ppoint)
            ' The flow direction grid is passed as both the cost distance and the back-link
            ' raster. The path therefore follows the grid's cell-to-cell directions from the
            ' clicked point.
            pTraceGeoemtry = pDistanceOp.CostPathAsPolyline(pMP, pInputGeoDs, pInputGeoDs)

            'if no paths could be found between in and out
            If pTraceGeoemtry.GeometryCount = 0 Then
                errmessage = "No flow path could be traced from the clicked point!"
                ToolWshFPInteractiveWk = 20003
                Exit Function
            End If

            'find the part that is in the drainage area
            pGeometry = CType(pFeature.ShapeCopy, ITopologicalOperator).Intersect(pTraceGeoemtry.Geometry(0), esriGeometryDimension.esriGeometry1Dimension)

            'add part in the drainage area as a graphic(with a new name and remove the
            'original flowpath generated by the distancepathop from drainage area
            'boundary within which the trace operation was done.
            ApConfigWork.apProgMgr.pUtils.AddGraphicLine(pGeometry, ApConfigWork.apProgMgr.pMap, 2, Nothing, 0, "InteractiveFp", False, 0, False)

            pEnvelop = pGeometry.Envelope
            ' Expand with asRatio True scales the envelope about its center. For example, a path
            ' envelope 1000 units wide becomes 1200 units wide, so the path is framed with a
            ' margin.
            pEnvelop.Expand(1.2, 1.2, True) ' scale to 20 % larger

            ApConfigWork.apProgMgr.pMxDoc.ActiveView.Extent = pEnvelop
            ApConfigWork.apProgMgr.pMxDoc.ActiveView.Refresh()
            ' Answering No leaves the feature class untouched, because no edit session has been
            ' opened yet. The Finally block still removes the preview graphic.
            If MsgBox("Do you want to create a longest flow path as shown?", MsgBoxStyle.YesNo, m_caption) = MsgBoxResult.No Then
                ToolWshFPInteractiveWk = 20000
                Exit Function
            End If
            'add the flow path to the feature layer
            'Start edit session
            pGPUtilies.SetupEditSession(CType(pLongestFPFC, IClass))
            ' From here on, the flag makes the Finally block call CleanupEditSession(True) on any
            ' exception or early exit, such as the HydroID check below.
            bEditOpen = True

            'get the HydroID of current drainage area
            pHydroIDValue = pFeature.Value(lDrainageAreaHydroIDIdx)

            'assign the same HydroID to the longestflowpath
            If IsDBNull(pHydroIDValue) Then
                errmessage = "HydroID is not assigned to the drainage feature!"
                ToolWshFPInteractiveWk = 20003
                Exit Function
            End If

            'delete the existing flow paths that have this HydroID value
            pQueryFilter = New QueryFilter
            ' The value is concatenated without quotes, which gives a clause such as "DRAINID =
            ' 125". This suits numeric fields only.
            pQueryFilter.WhereClause = pLongestFPApField.Name & " = " & pHydroIDValue & ""

            pFeatureCursor = pLongestFPFC.Search(pQueryFilter, False)

            pFeature = pFeatureCursor.NextFeature
            ' Every existing path with this drainage identifier is deleted before the insert.
            ' Clicking the same area twice therefore replaces its path instead of adding a second
            ' one.
            Do Until pFeature Is Nothing
                pFeature.Delete()
                pFeature = pFeatureCursor.NextFeature
            Loop

            pNewFeature = pLongestFPFC.CreateFeature
            pNewFeature.Shape = pGeometry
            ' The new path carries the drainage polygon's HYDROID in its DRAINID field, which is
            ' the same value the delete query matched on.
            pNewFeature.Value(lLongestFPHydroIDIdx) = pHydroIDValue
            pNewFeature.Store()

            'Set geometry and attributes
            'when the original trace coverage polyline has to be flipped
            'make a line from start to end without keeping its shape
            dCellSize = CType(CType(pInputGeoDs, IRasterBandCollection).Item(0), IRasterProps).MeanCellSize.X / 2

            pCurve = pNewFeature.Shape
            'Check weather teh flowpath just beginning point or end point is closer to
            'the pour points of Drainage area
            Dim pRelOperator As IRelationalOperator = CType(CType(CType(pCurve.FromPoint, ITopologicalOperator).Buffer(dCellSize), IPolygon), IRelationalOperator)
            pCurve = pNewFeature.Shape
            ' If the clicked point is not within half a cell of the line's start, the line is
            ' reversed and stored again, so the saved path always begins at the clicked point.
            If pRelOperator.Contains(ppoint) = False Then
                pCurve.ReverseOrientation()
                pNewFeature.Shape = pCurve
                pNewFeature.Store()
            End If

            'RELEASE EDIT SESSION
            ApConfigWork.apProgMgr.pUtils.RemoveElementsByName(ApConfigWork.apProgMgr.pMap, "InteractiveFp")

            pGPUtilies.CleanupEditSession(False)
            ' The session is closed with False on success, and the flag is cleared so the Finally
            ' block does not close it a second time.
            bEditOpen = False

            'assign HydroIDs to the new flow path
            pTrackCancel = New CancelTracker
            Dim pGP As GeoProcessorClass = New GeoProcessorClass
            args = New ESRI.ArcGIS.esriSystem.VarArray
            args.Add(pLongestFPFeatureLayer)
            args.Add("OVERWRITE_NO")
            ' AssignHydroID_archydro runs through the geoprocessor after the edit session is
            ' closed, with the LongestFlowPath layer and "OVERWRITE_NO" as its two arguments.
            CType(pGP, IGeoProcessor).Execute("AssignHydroID_archydro", args, pTrackCancel)

        Catch ex As Exception
            errmessage = ex.Message
            ToolWshFPInteractiveWk = 20003
        Finally
            ' This releases the cursor used by the delete loop. It is already Nothing if the
            ' function left before that search.
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            ' The graphics are removed and the view is refreshed on success, decline and failure
            ' alike.
            ApConfigWork.apProgMgr.pUtils.RemoveElementsByName(ApConfigWork.apProgMgr.pMap, "FlowPathPoint")
            ApConfigWork.apProgMgr.pUtils.RemoveElementsByName(ApConfigWork.apProgMgr.pMap, "InteractiveFp")
            If bEditOpen Then
                pGPUtilies.CleanupEditSession(True)
            End If

            ApConfigWork.apProgMgr.pMxDoc.ActiveView.Refresh()
        End Try
    End Function

End Class
