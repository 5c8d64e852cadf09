' An ArcMap tool that lets the user click inside one subbasin and turns the cost path traced from
' that click over a flow direction grid into a longest-flow-path feature. OnClick captures the
' map, view and display transformation, then InteractiveFlowpathWp resolves the raster, subbasin
' and flow path layers into m_apLayers. Each left press stores its map point in m_pointCol. The
' release runs InteractiveFlowpathWk, which traces, clips and previews the path and asks for
' confirmation. On a yes it replaces older flow paths in that subbasin and writes lengths, end
' elevations and slope inside one edit session. OnClick must therefore run before the mouse
' handlers, which rely on the state it sets.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Windows.Forms
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Editor
''' <summary>
''' Exposed to COM under the three GUIDs below so ArcMap can create the tool; cursor, caption,
''' bitmap and help handling come from BaseTool through the m_ fields set in OnCreate.
''' </summary>
<ComClass(LongestFpInteractive.ClassId, LongestFpInteractive.InterfaceId, LongestFpInteractive.EventsId)> _
Public Class LongestFpInteractive
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

    ''' <summary>
    ''' COM registration keys the class and its interfaces by these identifiers, so they must stay
    ''' fixed once registered.
    ''' </summary>
    Public Const ClassId As String = "D662B0A7-8EDB-4C54-8CC1-43178C92C7BD"
    Public Const InterfaceId As String = "DD99E320-2350-4395-8E67-DBCEBC0F9111"
    Public Const EventsId As String = "B0547AB2-69EF-46F4-AA1D-841E2302C66E"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen
    ''' <summary>
    ''' Holds only the latest left-pressed point as a one-point multipoint; it is the source
    ''' geometry for the cost path and is rebuilt on every press.
    ''' </summary>
    Private m_pointCol As IPointCollection
    ''' <summary>
    ''' Map-space location of the latest left press; InteractiveFlowpathWk uses it to find the
    ''' subbasin that was clicked.
    ''' </summary>
    Private m_point As IPoint
    Private m_graphCon As IGraphicsContainer
    Private m_disp As IScreenDisplay
    ''' <summary>
    ''' Set in OnClick and used by OnMouseDown to turn screen pixels into map coordinates, so
    ''' OnClick must have run before any press.
    ''' </summary>
    Private m_dispTrans As IDisplayTransformation
    Private m_title As String
    ''' <summary>
    ''' Resolved layer definitions from InteractiveFlowpathWp; OnMouseUp checks for Nothing before
    ''' tracing.
    ''' </summary>
    Private m_apLayers As ApLayers

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        m_app = hook
        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "Interactive flow path"
        m_message = "Interactively define flow path for a selected basin"
        m_name = m_category & "_" & m_caption   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
        m_toolTip = m_caption
        ' Loads the shared configuration now so the help file name read next is available; OnClick
        ' loads it again and cancels if that fails.
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName
        m_cursor = Cursors.Cross
        ' The toolbar image is read from a resource embedded in this assembly, so the resource
        ' name must match the embedded file exactly.
        m_bitmap = New System.Drawing.Bitmap(Me.GetType.Assembly.GetManifestResourceStream("ESRI.PRIREFEN.FendeTo.hand_with_pen.bmp"))
        ' The help topic comes from the InteractiveFlowpath entry of the HMS configuration node;
        ' when that is empty the caption is used instead.
        m_helpTopic = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "InteractiveFlowpath", apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apHelpTopic), "", "")
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub


    Public Overrides Sub OnClick()
        Try
            ' Document, map and view are re-read on each click, so the tool works on whichever map
            ' has focus at that moment.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            Dim strMessage As String = ""

            '===============================================
            'In case the document is not yet saved
            If Not apProgMgr.pUtils.IsDocumentSaved(m_app, "", "", True) Then
                strMessage = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(strMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            If Not ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "") Then
                strMessage = "Could not load GeoHMS configuration. Please check the installation and try again!"
                MsgBox(strMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' The same cursor shape is reapplied before each long step in InteractiveFlowpathWk.
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            ' Graphics container, screen display and its transformation are cached here for the
            ' mouse handlers.
            m_graphCon = m_activeview.GraphicsContainer
            m_disp = m_activeview.ScreenDisplay
            m_dispTrans = m_disp.DisplayTransformation

            ' Resolves the input and output layers into m_apLayers and shows its own error
            ' messages.
            InteractiveFlowpathWp(0)
            If strMessage <> "" Then
                If strMessage <> CStr(20000) Then
                    MsgBox(strMessage, MsgBoxStyle.Information, m_caption)
                End If
                Exit Sub
            End If

        Catch ex As Exception
            ' A message of "20000" marks a cancel the user already chose, so it is not shown.
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Occurs when this command is mouse ups
    ''' </summary>
    ''' <param name="Button"></param>
    ''' <param name="Shift"></param>
    ''' <param name="X">The x-coordinate</param>
    ''' <param name="Y">The y-coordinate</param>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim exMessage As String = ""
        ' Only the left button records a point, so only its release traces.
        If Button <> 1 Then Exit Sub
        ' m_apLayers is set only when InteractiveFlowpathWp resolved the layers, so a failed
        ' OnClick stops the trace here.
        If m_apLayers Is Nothing Then
            MsgBox("Could not get input/output definition. Operation cancelled!", MsgBoxStyle.Information, m_title)
            Exit Sub
        End If
        ' Errors arrive through the ByRef exMessage; the function's return value is not used here.
        InteractiveFlowpathWk(m_apLayers, exMessage)

        If exMessage <> "" Then
            MsgBox(exMessage, MsgBoxStyle.Information, m_title)
        End If
    End Sub
    ''' <summary>
    ''' Occurs when this command is mouse downs
    ''' </summary>
    ''' <param name="Button"></param>
    ''' <param name="Shift"></param>
    ''' <param name="X">The x-coordinate</param>
    ''' <param name="Y">The y-coordinate</param>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        ' Only the left button records a point, and a new multipoint replaces the old one, so each
        ' trace uses just the latest press.
        If (Button = 1) Then
            m_point = m_dispTrans.ToMapPoint(X, Y)
            m_pointCol = New Multipoint
            m_pointCol.AddPoint(m_point)
        End If
    End Sub

    Private Sub InteractiveFlowpathWp(ByVal exMessage As String)
        Try
            ' The active project ID comes from the GenerateProject entry; an empty value falls
            ' back to 999, and only numeric values update HMSConfig.ProjectID, which names the
            ' output layer below.
            Dim strActiveProjectID As String = apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "GenerateProject", "ActiveProjectID", "", "")
            strActiveProjectID = IIf(strActiveProjectID = "", 999, strActiveProjectID)
            If IsNumeric(strActiveProjectID) Then HMSConfig.ProjectID = CLng(strActiveProjectID)

            Dim apFld As ApField
            Dim apFlds As ApFields
            Dim apLayer As ApLayer
            Dim apLayers As New ApLayers
            ' RawDEM and FlowDirGrid are raster inputs; Subbasin is a vector input described with
            ' an integer HYDROID field marked apYes.
            apLayer = apLayers.Create("RawDEM", True, ApLayer.ApLayerType.apTpRasLayer)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("FlowDirGrid", True, ApLayer.ApLayerType.apTpRasLayer)
            apLayers.Add(apLayer, apLayer.TagName)
            apLayer = apLayers.Create("Subbasin", True, ApLayer.ApLayerType.apTpVectLayer)
            apFlds = apLayer.Fields
            apFld = apFlds.Create("HYDROID", ApField.ApFieldMustExist.apYes, esriFieldType.esriFieldTypeInteger)
            apFlds.Add(apFld, apFld.TagName)
            apLayer.Fields = apFlds
            apLayers.Add(apLayer, apLayer.TagName)

            ' The output is a simple polyline layer whose name is suffixed with the project ID,
            ' e.g. ProjectID 999 gives LongestFlowPath999.
            apLayer = apLayers.Create("LongestFlowPath", False, _
                                                  ApLayer.ApLayerType.apTpVectLayer, _
                                                  ApLayer.ApLayerCreation.ApPreferedCreate, Nothing, _
                                                  esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False, "LongestFlowPath" & HMSConfig.ProjectID)
            apFlds = apLayer.Fields
            'Create new attribute for Longest Flow Path feature class
            apFld = apFlds.Create("DRAINID", ApField.ApFieldMustExist.apOptional, esriFieldType.esriFieldTypeInteger)
            apFlds.Add(apFld, apFld.TagName)
            apFld = apFlds.Create("SLP", ApField.ApFieldMustExist.apOptional, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName) ' Stores slope for longest flow path
            apFld = apFlds.Create("ELEVUP", ApField.ApFieldMustExist.apOptional, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName) 'Stores starting point elevation for longest flow path
            apFld = apFlds.Create("ELEVDS", ApField.ApFieldMustExist.apOptional, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName) ' Stores ending point elevation for longest flow path
            apFld = apFlds.Create("LENGTHDOWN", ApField.ApFieldMustExist.apOptional, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName) ' Stores length of the traced path for longest flow path
            apFld = apFlds.Create("LONGESTFL", ApField.ApFieldMustExist.apOptional, esriFieldType.esriFieldTypeDouble)
            apFlds.Add(apFld, apFld.TagName) 'Stores length of longest flow path
            apLayer.Fields = apFlds
            apLayers.Add(apLayer, apLayer.TagName)

            ' Each entry is keyed by a resource string so GetApLayersByCollection receives the
            ' caption, help link, debug level, map name and config node.
            Dim inputTags As New dCollection
            inputTags.Add(m_caption, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apCaption))
            ' The help link targets an anchor built from the topic with spaces turned into
            ' underscores, e.g. "Interactive flow path" becomes "Interactive_flow_path".
            inputTags.Add(ApConfig.AppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS_Users_Manual_Version_10.1.htm#" & Replace(Trim(m_helpTopic), " ", "_"), apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apHelpFile))
            inputTags.Add(m_helpTopic, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apHelpTopic))
            inputTags.Add(ApConfigBasic.ProgDebugLevel, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apProgDebugLevel))
            inputTags.Add(m_map.Name, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apMapName))
            inputTags.Add(HMSConfig.HMSConfigNodeName, apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apConfigNodeName))

            ' The result holds the resolved ApLayers at index 0 or, when that is Nothing, an
            ' ApError at index 1.
            Dim ResultCollAll As dCollection = apProgMgr.GetApLayersByCollection(apLayers, inputTags)
            If ResultCollAll Is Nothing Then
                exMessage = "Could not get input/output definition. Operation cancelled!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            Else
                apLayers = ResultCollAll.GetValue(0)
                ' If both the layers and the error are Nothing, nothing is reported and m_apLayers
                ' keeps its earlier value.
                If apLayers Is Nothing Then
                    Dim apErr As ApError = ResultCollAll.GetValue(1)
                    If Not apErr Is Nothing Then
                        exMessage = apErr.Message
                        ' An error whose message is "20000" is a cancel and stays silent.
                        If exMessage <> "" AndAlso exMessage <> CStr(20000) Then
                            MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                        End If
                        Exit Sub
                    End If
                Else
                    m_apLayers = apLayers
                End If
            End If
        Catch ex As Exception
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Runs the trace-and-store sequence for the point stored by OnMouseDown; failures and cancels
    ''' are passed back in exMessage, with "20000" meaning the user declined the preview.
    ''' </summary>
    Public Function InteractiveFlowpathWk(ByVal apLayers As ApLayers, ByRef exMessage As String) As String
        Dim pRasAnalysisEnv As IRasterAnalysisEnvironment
        Dim pFeatCursorTo As IFeatureCursor
        Dim pFeatCursorAt As IFeatureCursor
        Try
            'Get data set layer from current map
            Dim pRawDEMApLayer As ApLayer
            Dim pRasLayerRawDEM As IRasterLayer
            Dim pGeoDatasetRawDEM As IGeoDataset
            Dim pFlowDirGridLayer As ApLayer
            Dim pRasLayerFlowDirGrid As IRasterLayer
            Dim pGeoDatasetFlowDirGrid As IGeoDataset
            Dim pFPLayer_apLayer As ApLayer
            Dim pFPLayer As IFeatureLayer
            Dim pFPFeatClass As IFeatureClass
            Dim pWSLayer As ApLayer
            Dim pWSFeatLyr As IFeatureLayer
            Dim pWSFeatCls As IFeatureClass
            Dim pWSHYDROIDFld As ApField
            Dim pWSLongestFlFld As ApField
            Dim elevUP As ApField
            Dim elevDS As ApField
            Dim slope As ApField
            Dim pWSDrainIDFld As ApField
            Dim pWSLenDownFld As ApField
            Dim pIdentify As IIdentify
            Dim MPerUnit As Double
            Dim rasterMPerUnit As Double
            Dim LengthUnit As Double
            Dim pDataset As IDataset
            Dim pWorkspace As IWorkspace
            Dim nFoundFeatures As Long
            Dim pWSFeat As IFeature
            Dim pDist As IDistanceOp
            Dim pPolylineCol As IGeometryCollection
            Dim pTopoOp As ITopologicalOperator
            Dim intersectGeom As IGeometry
            Dim pEnvelope As IEnvelope
            Dim IDfName As Object
            Dim nFeats As Long
            Dim pFPFeatCursor As IFeatureCursor
            Dim pFPFeat As IFeature
            Dim pRelationalOp1 As IRelationalOperator
            Dim pRelationalOp2 As IRelationalOperator
            Dim pCurveGeom As ICurve
            Dim pTestLine As ICurve
            Dim flowpathFeature As IFeature
            Dim pCurve As ICurve
            Dim lengthDown As Double
            Dim startpoint As IPoint
            Dim endpoint As IPoint
            Dim rasterIdentifyResults As IArray
            Dim pRasterIdentifyTemp As IRasterIdentifyObj
            Dim dWSStartElev As Double
            Dim dWSEndElev As Double
            Dim dSlope As Double

            ' Layers are fetched by the tag names defined in InteractiveFlowpathWp;
            ' UpdateFieldsIndex runs before any field index is read so the indices match the
            ' actual feature classes.
            pRawDEMApLayer = apLayers.GetApLayerByTagName("RawDEM")
            pRasLayerRawDEM = pRawDEMApLayer.pLayer
            pGeoDatasetRawDEM = pRasLayerRawDEM.Raster
            pFlowDirGridLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            pRasLayerFlowDirGrid = pFlowDirGridLayer.pLayer
            pGeoDatasetFlowDirGrid = pRasLayerFlowDirGrid.Raster
            pFPLayer_apLayer = apLayers.GetApLayerByTagName("LongestFlowpath")
            pFPLayer = pFPLayer_apLayer.pLayer
            pFPFeatClass = pFPLayer.FeatureClass
            pFPLayer_apLayer.Fields.UpdateFieldsIndex(pFPFeatClass)
            pWSLayer = apLayers.GetApLayerByTagName("Subbasin")
            pWSFeatLyr = pWSLayer.pLayer
            pWSFeatCls = pWSFeatLyr.FeatureClass
            pWSLayer.Fields.UpdateFieldsIndex(pWSFeatCls)
            pWSHYDROIDFld = pWSLayer.Fields.GetApFieldByTagName("HYDROID")
            pWSLongestFlFld = pFPLayer_apLayer.Fields.GetApFieldByTagName("LONGESTFL")
            elevUP = pFPLayer_apLayer.Fields.GetApFieldByTagName("ELEVUP")
            elevDS = pFPLayer_apLayer.Fields.GetApFieldByTagName("ELEVDS")
            slope = pFPLayer_apLayer.Fields.GetApFieldByTagName("SLP")
            pWSDrainIDFld = pFPLayer_apLayer.Fields.GetApFieldByTagName("DRAINID")
            pWSLenDownFld = pFPLayer_apLayer.Fields.GetApFieldByTagName("LENGTHDOWN")
            ' Elevations are identified on the raw DEM layer, not on the flow direction grid.
            pIdentify = pRasLayerRawDEM

            ' ReturnMetersPerUnit fills meters per unit for the map and the raster; LengthUnit is
            ' raster over map, e.g. 0.3048 over 1 gives 0.3048, so a DEM value of 1000 becomes
            ' 304.8.
            exMessage = m_hmsFunctions.ReturnMetersPerUnit(pGeoDatasetRawDEM, m_map, MPerUnit, rasterMPerUnit, True)

            If exMessage <> "" Then
                Exit Function
            Else
                LengthUnit = rasterMPerUnit / MPerUnit
            End If

            '1) Query the subbasin layer to find out what subbasin feature the point was clicked on.
            pDataset = pFPFeatClass
            pWorkspace = pDataset.Workspace
            ' The clicked point must fall in exactly one subbasin; the count from SpatialQuery
            ' decides, and the first feature is kept as pWSFeat.
            pFeatCursorTo = HMSFunctions.SpatialQuery(pWSFeatCls, m_point, esriSpatialRelEnum.esriSpatialRelIntersects, nFoundFeatures)
            pWSFeat = pFeatCursorTo.NextFeature

            ' Query for the drainage area
            If nFoundFeatures = 0 Then
                exMessage = "No drainage area found for the clicked point!"
                Exit Function
            End If
            If nFoundFeatures > 1 Then
                exMessage = "More than one drainage area found for the clicked point. Click only one area and try again!"
                Exit Function
            End If

            ' Set the appropriate raster environment settings.
            pRasAnalysisEnv = RasterHelper.SetNewDefaultEnvironment(pGeoDatasetFlowDirGrid, exMessage, Nothing)
            If exMessage <> "" Then
                Return exMessage
            End If

            m_mousecursor.SetCursor(2)

            ' Find Least Cost Path
            pDist = New RasterDistanceOp
            ' The flow direction grid is passed as both cost and backlink raster, and m_pointCol
            ' holds the single clicked point, so the first geometry of the result is the traced
            ' path.
            pPolylineCol = pDist.CostPathAsPolyline(m_pointCol, pGeoDatasetFlowDirGrid, pGeoDatasetFlowDirGrid)

            ' Versioned registration is attempted before the edit session on the output workspace
            ' begins.
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)

            ApConfigWork.Editor.StartEditing(pWorkspace)

            m_mousecursor.SetCursor(2)

            ' Clip the path to the subbasin
            pTopoOp = pWSFeat.ShapeCopy
            ' Intersecting with the subbasin polygon in one dimension keeps only the line parts
            ' inside it.
            intersectGeom = pTopoOp.Intersect(pPolylineCol.Geometry(0), esriGeometryDimension.esriGeometry1Dimension)

            ' The clipped line is drawn as a graphic named InteractiveFp so Finally can remove it
            ' by name whatever the outcome.
            ApConfigWork.apProgMgr.pUtils.AddGraphicLine(intersectGeom, m_map, 2, Nothing, 0, "InteractiveFp", False, 0, False)
            m_activeview.Refresh()

            ' try to expand 20% the active view so the user can visualize polyline 
            pEnvelope = intersectGeom.Envelope
            ' With asRatio True, 1.2 scales width and height about the center, e.g. 1000 by 500
            ' becomes 1200 by 600.
            pEnvelope.Expand(1.2, 1.2, True)
            m_activeview.Extent = pEnvelope  ' Shows the specific area in the screen     

            ' Declining discards the edit session; no operation has started yet, so only
            ' StopEditing is called.
            If MsgBox("Do you want to create a longest flow path as shown?", MsgBoxStyle.YesNo, m_caption) = MsgBoxResult.No Then
                exMessage = CStr(20000)
                ApConfigWork.Editor.StopEditing(False)
                Exit Function
            End If
            m_mousecursor.SetCursor(2)
            ' Deletions, the new feature and its attributes form one edit operation, closed by
            ' StopOperation below.
            ApConfigWork.Editor.StartOperation()
            IDfName = pWSFeat.Value(pWSHYDROIDFld.index)

            ' Query for all polylines that intersect the drainage subbasin
            pFPFeatCursor = HMSFunctions.SpatialQuery(pFPFeatClass, pWSFeat.ShapeCopy, esriSpatialRelEnum.esriSpatialRelIntersects, nFeats)

            ' Get the first feature from the cursor.
            pFPFeat = pFPFeatCursor.NextFeature

            pRelationalOp1 = pWSFeat.ShapeCopy

            ' Delete the features that start or end within the drainage subbasin.
            While pFPFeat Is Nothing = False
                pCurveGeom = pFPFeat.ShapeCopy
                ' The fractions are normalized, trimming 0.1% off each end, so an end lying on the
                ' boundary moves just inside when the line runs inward and Contains then sees it.
                pCurveGeom.GetSubcurve(0.001, 0.999, True, pTestLine)
                If pRelationalOp1.Contains(pTestLine.FromPoint) Then
                    pFPFeat.Delete()
                Else
                    If pRelationalOp1.Contains(pTestLine.ToPoint) Then
                        pFPFeat.Delete()
                    End If
                End If
                ' Get the next feature from the cursor.
                pFPFeat = pFPFeatCursor.NextFeature
            End While
            ' The cursor is released right away so it does not hold the class while the new
            ' feature is created.
            If Not pFPFeatCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFPFeatCursor)
                pFPFeatCursor = Nothing
            End If


            'create the flowpath (longest Flow path)
            flowpathFeature = pFPFeatClass.CreateFeature
            flowpathFeature.Shape = pPolylineCol.Geometry(0)
            flowpathFeature.Store()
            pCurve = flowpathFeature.ShapeCopy
            lengthDown = pCurve.Length
            flowpathFeature.Shape = intersectGeom 'clip the flowpath to be limited to the subbasin feature

            ' DRAINID ties the flow path to the HYDROID of the clicked subbasin.
            flowpathFeature.Value(pWSDrainIDFld.index) = pWSFeat.Value(pWSHYDROIDFld.index)
            flowpathFeature.Value(pWSLenDownFld.index) = lengthDown
            flowpathFeature.Value(pWSLongestFlFld.index) = pCurve.Length

            flowpathFeature.Store()
            pCurve = flowpathFeature.Shape

            ' If the polyline ends inside the subbasin polygon, it needs to be reversed
            pRelationalOp2 = pWSFeat.ShapeCopy
            If pRelationalOp2.Contains(pCurve.ToPoint) Then
                pCurve.ReverseOrientation() 'Reverse the feature starting and end point
            End If

            'Identifying start and end point of polyline for elevation extraction
            startpoint = pCurve.FromPoint
            endpoint = pCurve.ToPoint

            'Identifying RAW DEM values in the same point of flowpath polyline 
            rasterIdentifyResults = pIdentify.Identify(startpoint)

            If Not rasterIdentifyResults Is Nothing Then
                pRasterIdentifyTemp = rasterIdentifyResults.Element(0)
                If pRasterIdentifyTemp.MapTip <> "NoData" Then
                    dWSStartElev = CDbl(pRasterIdentifyTemp.MapTip)
                    dWSStartElev = dWSStartElev * LengthUnit
                End If
            End If

            rasterIdentifyResults = pIdentify.Identify(endpoint)

            If Not rasterIdentifyResults Is Nothing Then
                pRasterIdentifyTemp = rasterIdentifyResults.Element(0)
                If pRasterIdentifyTemp.MapTip <> "NoData" Then
                    dWSEndElev = CDbl(pRasterIdentifyTemp.MapTip)
                    dWSEndElev = dWSEndElev * LengthUnit
                End If
            End If

            'Compute slope as the change in elevation over the length of the flow path. 
            dSlope = (dWSStartElev - dWSEndElev) / pCurve.Length
            flowpathFeature.Value(slope.index) = dSlope
            flowpathFeature.Value(elevUP.index) = dWSStartElev
            flowpathFeature.Value(elevDS.index) = dWSEndElev
            flowpathFeature.Store()

            ' Renderer and table of contents are refreshed so the new feature shows.
            m_hmsFunctions.setApLayerRenderer(pFPLayer_apLayer, Nothing, "")
            m_doc.UpdateContents()

            ' Saving the edits commits the deletions and the new feature together.
            ApConfigWork.Editor.StopOperation("")
            ApConfigWork.Editor.StopEditing(True)

            ' The output layer records under its Subbasin tag which subbasin layer it was built
            ' from.
            pFPLayer_apLayer.SetTagValue("Subbasin", pWSLayer.AliasName)

            pRasAnalysisEnv.Reset()

            Exit Function

        Catch ex As Exception
            ' On failure an open session has its operation closed and its edits discarded, so
            ' neither deletions nor the new feature are saved.
            If ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            ' The full exception text, stack included, goes back to the caller.
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Finally runs on every exit, including the early ones and a declined preview: it
            ' resets the environment, refreshes, releases cursors and removes the preview graphic.
            If Not pRasAnalysisEnv Is Nothing Then pRasAnalysisEnv.Reset()
            m_activeview.Refresh()
            If Not pFeatCursorTo Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursorTo)
                pFeatCursorTo = Nothing
            End If
            If Not pFeatCursorAt Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursorAt)
                pFeatCursorAt = Nothing
            End If
            apProgMgr.pUtils.RemoveElementsByName(m_map, "InteractiveFp")
        End Try
    End Function

End Class
