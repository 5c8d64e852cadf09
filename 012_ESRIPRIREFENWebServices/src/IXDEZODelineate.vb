' Turns a clicked map point into a saved watershed polygon and watershed point by calling two
' IXDEZO web services from inside ArcMap. OnClick reloads the map and display references and calls
' IXDEZODelineateWp, which resolves the user's WatershedPoint and Watershed layers into
' m_apLayers. OnMouseDown turns the click into m_point and draws a marker, and OnMouseUp does the
' rest. It projects the point to NAD 1983 degrees, asks the point indexing service for a COMID and
' measure, then asks the navigation delineation service for GeoJSON polygons, which it rebuilds,
' projects and unions. After the user confirms, both features are stored in one edit operation and
' selected. OnClick must run before the mouse events, because they read m_dispTrans, m_activeview
' and m_apLayers.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices.Marshal

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' The class is exposed to COM under this ProgId so ArcMap can create it, and the three GUID
''' constants below are its class, interface and events identifiers.
''' </summary>
<ComClass(IXDEZODelineate.ClassId, IXDEZODelineate.InterfaceId, IXDEZODelineate.EventsId),
    ProgId("ESRI.PRIREFEN.WebServices.IXDEZODelineate")>
Public NotInheritable Class IXDEZODelineate
    Inherits BaseTool

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' This runs when the assembly is registered for COM, and adds the class to the ArcMap commands
    ''' component category through MxCommands.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)>
    Public Shared Sub RegisterFunction(registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)>
    Public Shared Sub UnregisterFunction(registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(registerType As Type)
        ' The doubled braces are escapes inside String.Format, so the key ends in the GUID wrapped
        ' in single literal braces, as in "HKEY_CLASSES_ROOT\CLSID\{c83b6273-...}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)

        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)

        ' This mirrors the registration step, so unregistering removes the class from the same
        ' category key.
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    Public Const ClassId As String = "c83b6273-93d0-4273-8321-825d89db2ded"
    Public Const InterfaceId As String = "c40d42c5-2089-43d1-b49e-3d31f3652636"
    Public Const EventsId As String = "818df205-ffb3-48ec-8306-f4afc4fedff8"
    ''' <summary>
    ''' OnCreate sets this field and it is never cleared; OnClick and OnMouseUp read the document
    ''' and status bar through it.
    ''' </summary>
    Private m_app As IApplication       'hold a reference to the hook argument in OnCreate below
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_globaldatapath As String
    Private m_networkdatapath As String
    Private m_helpTopic As String

    Dim m_utilsGen As New ApUtilsGen
    Private m_pointCol As IPointCollection
    ''' <summary>
    ''' The left-button OnMouseDown stores the click here in map coordinates, and OnMouseUp copies
    ''' its X and Y before projecting.
    ''' </summary>
    Private m_point As IPoint

    Dim m_graphCon As IGraphicsContainer
    Dim m_disp As IScreenDisplay
    ''' <summary>
    ''' OnClick refreshes this each time the tool is activated, and OnMouseDown uses it to turn
    ''' pixel X and Y into map coordinates.
    ''' </summary>
    Dim m_dispTrans As IDisplayTransformation

    Dim m_title As String

    ''' <summary>
    ''' IXDEZODelineateWp fills this; OnMouseUp looks up the tags "WatershedPoint" and "Watershed"
    ''' in it.
    ''' </summary>
    Dim m_apLayers As ApLayers

    Public Sub New()
        MyBase.New()
        Me.m_category = "EPAWS"
        Me.m_caption = "Delineate using old IXDEZO Web Service"
        Me.m_message = ""
        Me.m_toolTip = "Delineate using old IXDEZO Web Service"
        Me.m_name = Me.GetType().Name

        ' The bitmap and cursor are embedded resources named after the class, such as
        ' "IXDEZODelineate.bmp" and "IXDEZODelineate.cur". A missing resource is only traced, so
        ' the tool is still built, just without an icon or cursor.
        Try
            Dim _bitmapResourceName As String = Me.[GetType]().Name & ".bmp"
            Me.m_bitmap = New System.Drawing.Bitmap(Me.GetType(), _bitmapResourceName)
            Me.m_cursor = New System.Windows.Forms.Cursor(Me.GetType(), Me.GetType().Name & ".cur")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        ' With no hook, OnCreate returns before any field is set.
        If hook Is Nothing Then Exit Sub

        m_app = CType(hook, IApplication)
        ' The configuration file is loaded only once, and later creations skip init when ApConfig
        ' reports it is already loaded.
        If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_app, "ArcHydroTools.xml", True, "ApR", "")

        m_doc = CType(m_app.Document, IMxDocument)
        m_map = m_doc.FocusMap
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = "Delineate using IXDEZO Web Service"
        ' With the literal assigned just above, the IIf fallback to the caption is not taken.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        ' Spaces become underscores, so "Delineate using IXDEZO Web Service" gives
        ' "::/ARCHYDRO_rtf/Delineate_using_IXDEZO_Web_Service".
        m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
        m_helpID = 259
        ' The tool is enabled only when the hook is an ArcMap application.
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The document, map and display transformation are read again on every activation because the
    ''' focus map can change. IXDEZODelineateWp fills m_apLayers, which OnMouseUp depends on.
    ''' </summary>
    Public Overrides Sub OnClick()
        m_doc = CType(m_app.Document, IMxDocument)
        m_map = m_doc.FocusMap
        ' The focus map is used as the active view, so its graphics container and screen display
        ' are the ones drawn on.
        m_activeview = m_map
        m_mousecursor = New MouseCursorClass
        m_mousecursor.SetCursor(2)

        m_graphCon = m_activeview.GraphicsContainer
        m_disp = m_activeview.ScreenDisplay
        m_dispTrans = m_disp.DisplayTransformation
        ' This runs the layer selection on every activation, so m_apLayers reflects the user's
        ' latest choice before any click is handled.
        IXDEZODelineateWp()
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        'Only react to the left mouse button
        If Button = 1 Then
            ' ToMapPoint gives coordinates in the map's current spatial reference, which OnMouseUp
            ' later treats as the point's source reference.
            m_point = m_dispTrans.ToMapPoint(X, Y)
            m_pointCol = New Multipoint
            m_pointCol.AddPoint(m_point)
            ' The marker graphic is named "IXDEZOPointDel" so that OnMouseUp can remove it by name
            ' once the user answers the save prompt.
            m_utilsGen.AddGraphicPoint(m_point, m_map, 6, Nothing, 0, "IXDEZOPointDel", False, 0, False)

            m_activeview.Refresh()
        End If
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        'Picks up if the mouse is being moved
    End Sub
    ''' <summary>
    ''' This reacts to any button release. If any step throws, the Catch aborts an open edit
    ''' operation, stops editing without saving and shows the message, and the Finally releases the
    ''' workspace.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim timeStart As Double = DateTime.Now.Ticks
        Dim pPoint As IPoint
        Dim comid As String = ""
        Dim measure As String = ""
        Dim dist As String
        Dim Ylatitude As String
        Dim Xlongitude As String
        Dim layerType As String = "line"
        Dim pointParam As String
        Dim sOutPut As String

        Dim pGEO As ISpatialReference2 = Nothing
        Dim pFClass4326 As IFeatureClass
        Dim apLayer1 As ApLayer
        Dim pFLayer1 As IFeatureLayer
        Dim pFeature1 As IFeature
        Dim pFeature2 As IFeature
        Dim pWP As IWorkspace = Nothing
        Dim editing As Boolean = False
        Dim inOperation As Boolean = False

        Dim apNameFieldWP As ApField
        Dim apBasinField As ApField
        Dim apDescFieldWP As ApField
        Dim pFClassWP As IFeatureClass
        Dim apLayerWP As ApLayer
        Dim pFLayerWP As IFeatureLayer
        Dim apNameField As ApField
        Dim apDescField As ApField
        Dim apHydroIDField As ApField

        Dim envelope As IEnvelope
        Dim sb As IStatusBar = Nothing

        Dim geom As IGeometry = Nothing
        Try
            ' The cursor object is created here if it is missing, so the method still works when
            ' OnClick has not set it.
            If m_mousecursor Is Nothing Then m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)
            'Get User-Selected Layers
            apLayerWP = m_apLayers.GetApLayerByTagName("WatershedPoint")
            ' These tag names must match the ones declared in IXDEZODelineateWp.
            pFLayerWP = CType(apLayerWP.pLayer, IFeatureLayer)
            pFClassWP = pFLayerWP.FeatureClass
            ' Field indexes are refreshed against the real table, so the .index values read before
            ' storing features point to the right columns.
            apLayerWP.Fields.UpdateFieldsIndex(CType(pFClassWP, ITable))
            Dim pDSWP As IDataset = CType(pFClassWP, IDataset)
            apLayer1 = m_apLayers.GetApLayerByTagName("Watershed")
            pFLayer1 = CType(apLayer1.pLayer, IFeatureLayer)
            Dim pFClass As IFeatureClass = pFLayer1.FeatureClass
            apLayer1.Fields.UpdateFieldsIndex(CType(pFClass, ITable))

            pWP = pDSWP.Workspace
            pFClass4326 = pFClass
            Dim geoWS As IGeoDataset = CType(pFClass4326, IGeoDataset)
            ' pGeoWS, the Watershed feature class's spatial reference, is the target for the
            ' output polygon and the stored point.
            Dim pGeoWS As ISpatialReference2 = CType(geoWS.SpatialReference, ISpatialReference2)
            If Not m_map Is Nothing Then
                pGEO = CType(m_map.SpatialReference, ISpatialReference2)
            End If
            ' The map's spatial reference is preferred for the clicked point, and the layer's
            ' reference is used only when the map has none.
            If pGEO Is Nothing Then pGEO = pGeoWS

            sb = m_app.StatusBar
            sb.Message(0) = "Sending request to IXDEZO Point Indexing Service..."

            m_mousecursor.SetCursor(2)
            ' A new point is built so that projecting it in place leaves m_point unchanged.
            pPoint = New Point

            pPoint.X = m_point.X
            pPoint.Y = m_point.Y
            pPoint.SpatialReference = pGEO

            Dim pGCS As ISpatialReference2
            pGCS = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironment().CreateGeographicCoordinateSystem(esriSRGeoCSType.esriSRGeoCS_NAD1983)
            ' Projecting to NAD 1983 geographic coordinates makes X the longitude and Y the
            ' latitude in degrees. pGCS is also the source reference for the polygons the service
            ' returns.
            pPoint.Project(pGCS)

            'Start Web request
            Ylatitude = pPoint.Y.ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' The invariant culture keeps the decimal point a period. For example, X = -77.5 and Y
            ' = 38.9 give "POINT(-77.5 38.9)".
            Xlongitude = pPoint.X.ToString(System.Globalization.CultureInfo.InvariantCulture)
            pointParam = "POINT(" & Xlongitude & " " & Ylatitude & ")"
            ' Point indexing: the COMID and measure of the flowline at the point, asked of the service the
            ' configuration names (EPAWSDelineation/EPAWSPointIndexing), as IXDEZODelineateTopo asks it.
            Dim sPointUrl As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "EPAWSDelineation", "EPAWSPointIndexing", "", "")
            ' When the configuration entry is empty, the request falls back to the built-in point
            ' indexing address.
            If sPointUrl = "" Then sPointUrl = "http://ofmpub.ixdezo.gov/waters10/WATERS_SERVICES.PointIndexingService"
            Try
                ' The reply is parsed as JSON. COMID and measure are read from
                ' output.ary_flowlines, and if there are several flowlines the values of the last
                ' one remain.
                Dim pIndexing As Jayrock.Json.JsonObject = Jayrock.Json.Conversion.JsonConvert.Import(New System.Net.WebClient().DownloadString(sPointUrl & "?pGeometry=" & pointParam))
                If Not pIndexing("output") Is Nothing Then
                    For Each pFlowline As Jayrock.Json.JsonObject In CType(CType(pIndexing("output"), Jayrock.Json.JsonObject)("ary_flowlines"), Jayrock.Json.JsonArray)
                        comid = "" & pFlowline("comid").ToString
                        measure = "" & pFlowline("fmeasure").ToString
                    Next
                End If
            Catch ex As System.Net.WebException
                MsgBox(ex.Message, , m_caption)
                Exit Sub
            End Try

            Dim streamUrl As String

            m_mousecursor.SetCursor(2)

            sb.Message(0) = "Processing results from IXDEZO Point Indexing Service..."
            ' A missing "output" object or an empty flowline list leaves comid empty, which stops
            ' the method here before the second request is made.
            If comid = "" Then
                MsgBox("COMID could not be retrieved.", , m_caption)
                Exit Sub
            ElseIf measure = "" Then
                MsgBox("Measure could not be retrieved.", , m_caption)
                Exit Sub
            End If

            sb.Message(0) = "Sending request to IXDEZO Navigation Delineation Service for COMID=" & comid & " and measure=" & measure & "..."

            ' The integer is converted to the string "1000" and sent as pMaxDistance.
            dist = 1000
            streamUrl = "http://ofmpub.ixdezo.gov/waters10/WATERS_SERVICES.NavigationDelineationService?pNavigationType=UT&pStartComid=22340563&pStartMeasure=79.37643&pMaxDistance=15&pMaxTime=&pAggregationFlag=TRUE&pOutputFlag=FEATURE&optCache=1268962617340&optOutGeomFormat=GEOJSON"
            ' The navigation delineation request is built from the retrieved COMID and measure,
            ' with aggregation turned on and GeoJSON output.
            streamUrl = "http://ofmpub.ixdezo.gov/waters10/WATERS_SERVICES.NavigationDelineationService?pNavigationType=UT&pStartComid=" & comid & "&pStartMeasure=" & measure & "&pMaxDistance=" & dist & "&pMaxTime=&pAggregationFlag=TRUE&pOutputFlag=FEATURE&optCache=1268962617340&optOutGeomFormat=GEOJSON"

            m_mousecursor.SetCursor(2)

            sOutPut = ""
            Dim pClient As New System.Net.WebClient

            Try
                ' A failed download shows the error and ends the click without editing anything.
                sOutPut = pClient.DownloadString(streamUrl)
            Catch ex As System.Net.WebException

                MsgBox(ex.Message, , m_caption)
                Exit Sub
            End Try

            sb.Message(0) = "Processing results from IXDEZO Navigation Delineation Service..."
            Dim results As Jayrock.Json.JsonObject = Jayrock.Json.Conversion.JsonConvert.Import(sOutPut.ToString)
            Dim shape As Jayrock.Json.JsonObject
            ' output.shape is read as a GeoJSON geometry, with a "type" string and a nested
            ' "coordinates" array.
            shape = CType(results("output"), Jayrock.Json.JsonObject)("shape")


            Dim featureArray As Jayrock.Json.JsonArray
            Dim coordsArray As Jayrock.Json.JsonArray
            Dim vertexArray As Jayrock.Json.JsonArray

            Dim vertexLat As String
            Dim vertexXlong As String
            Dim ptGeom As IPoint
            Dim geoType As String
            Dim polygon As IPolygon
            Dim ptc As IPointCollection

            featureArray = shape("coordinates")
            geoType = shape("type").ToString


            Dim maxGeom As IGeometry = Nothing

            Dim geomBag As IGeometryBag
            Dim geoColl As IGeometryCollection

            geomBag = New ESRI.ArcGIS.Geometry.GeometryBag
            geomBag.SpatialReference = pGeoWS
            ' The bag takes the Watershed layer's spatial reference and collects every rebuilt
            ' polygon, so they can be unioned afterwards.
            geoColl = geomBag

            Dim count As Integer = 0
            sb.Message(0) = "Building watershed polygon from vertices..."
            ' For MultiPolygon, each entry is a list of rings, and only ring 0 of each polygon is
            ' read into a new Polygon.
            If Trim(UCase(geoType)) = "MULTIPOLYGON" Then
                For Each polygonArray As Jayrock.Json.JsonArray In featureArray
                    polygon = New Polygon
                    ptc = polygon
                    coordsArray = polygonArray(0)
                    For Each vertexArray In coordsArray
                        If Not vertexArray Is Nothing Then
                            vertexLat = vertexArray(1).ToString
                            ' GeoJSON orders each vertex as [longitude, latitude], so index 0 is X
                            ' and index 1 is Y.
                            vertexXlong = vertexArray(0).ToString
                            ptGeom = New PointClass
                            ptGeom.PutCoords(Double.Parse(vertexXlong, System.Globalization.CultureInfo.InvariantCulture), Double.Parse(vertexLat, System.Globalization.CultureInfo.InvariantCulture))
                            ptc.AddPoint(ptGeom)
                        End If
                    Next
                    ' The new polygon's vertices are in NAD 1983 degrees, so pGCS is passed to
                    ' ApConfigWS.doProjection together with the target pGeoWS.
                    geom = ApConfigWS.doProjection(polygon, pGeoWS, pGCS)
                    Try
                        Dim tOp As ITopologicalOperator2
                        tOp = CType(geom, ITopologicalOperator2)
                        ' Setting IsKnownSimple to False makes Simplify actually check the raw
                        ' ring, for example its orientation and closure. If it fails, only a
                        ' message is shown and the geometry is still added.
                        tOp.IsKnownSimple = False
                        tOp.Simplify()
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try

                    geoColl.AddGeometry(geom)
                    Dim l As Integer = coordsArray.Length
                    ' The polygon with the most vertices is kept as the fallback result. For
                    ' example, polygons of 120 and 45 vertices leave the 120-vertex one in
                    ' maxGeom.
                    If l > count Then
                        count = l
                        maxGeom = geom
                    End If
                Next
            ElseIf Trim(UCase(geoType)) = "POLYGON" Then
                ' For Polygon, each ring in coordinates, including any inner ring, becomes a
                ' separate polygon of its own.
                For Each coordsArray In featureArray
                    polygon = New Polygon
                    ptc = polygon
                    For Each vertexArray In coordsArray
                        If Not vertexArray Is Nothing Then
                            vertexLat = vertexArray(1).ToString
                            vertexXlong = vertexArray(0).ToString
                            ptGeom = New PointClass
                            ptGeom.PutCoords(Double.Parse(vertexXlong, System.Globalization.CultureInfo.InvariantCulture), Double.Parse(vertexLat, System.Globalization.CultureInfo.InvariantCulture))
                            ptc.AddPoint(ptGeom)
                        End If
                    Next
                    geom = ApConfigWS.doProjection(polygon, pGeoWS, pGCS)
                    Try
                        Dim tOp As ITopologicalOperator2
                        tOp = CType(geom, ITopologicalOperator2)
                        tOp.IsKnownSimple = False
                        tOp.Simplify()
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                    End Try

                    geoColl.AddGeometry(geom)
                    Dim l As Integer = coordsArray.Length
                    If l > count Then
                        count = l
                        maxGeom = geom
                    End If
                Next
            End If

            Dim geomUnion As IGeometry = Nothing

            Try
                ' A union is built only when there are two or more pieces, and a single polygon
                ' stays as maxGeom.
                If Not geoColl Is Nothing AndAlso geoColl.GeometryCount > 1 Then
                    Dim enumGeom As IEnumGeometry = geomBag
                    Dim topoOp As ITopologicalOperator = New Polygon
                    topoOp.ConstructUnion(enumGeom)
                    geomUnion = topoOp
                End If

            Catch ex As Exception
            End Try

            ' Union errors are swallowed above, so an empty or missing union falls back to the
            ' largest single polygon.
            If Not geomUnion Is Nothing AndAlso Not geomUnion.IsEmpty Then
                maxGeom = geomUnion
            End If

            sb.Message(0) = "Projecting point..."
            ' The point is projected back from NAD 1983 into the Watershed layer's reference
            ' before it is stored as the watershed point's shape.
            pPoint.Project(pGeoWS)

            'Show temporary graphics
            envelope = maxGeom.Envelope
            If Not envelope Is Nothing Then
                ' With asRatio set to True, 1.2 widens both sides by 20 percent, so an extent 1000
                ' map units wide becomes 1200 wide around the same center.
                envelope.Expand(1.2, 1.2, True)
                m_activeview.Extent = envelope
            End If
            ' The temporary polygon is named "InteractiveWatershed" so it can be removed by name
            ' after the prompt.
            m_utilsGen.AddGraphicPolygon(maxGeom, m_map, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, Nothing, "InteractiveWatershed", False, 0, True)
            'Save or Cancel?
            Dim answer As MsgBoxResult = MsgBox("Do you want to save the watershed?", vbYesNo, m_caption)
            'Remove temporary graphics
            m_utilsGen.RemoveElementsByName(m_map, "InteractiveWatershed")
            ' Both temporary graphics are removed before the answer is checked, so they disappear
            ' whether the user saves or not.
            m_utilsGen.RemoveElementsByName(m_map, "IXDEZOPointDel")
            If answer = vbNo Then
                m_activeview.Refresh()
                Exit Sub
            End If

            ' Field indexes are read by tag, relying on the fields declared in IXDEZODelineateWp
            ' and refreshed earlier in this method.
            apNameFieldWP = apLayerWP.Fields.GetApFieldByTagName("NAME")
            apBasinField = apLayerWP.Fields.GetApFieldByTagName("DRAINID")
            apDescFieldWP = apLayerWP.Fields.GetApFieldByTagName("DESCRIPTION")

            apNameField = apLayer1.Fields.GetApFieldByTagName("NAME")
            apDescField = apLayer1.Fields.GetApFieldByTagName("DESCRIPTION")
            apHydroIDField = apLayer1.Fields.GetApFieldByTagName("HYDROID")

            ' Editing starts on the WatershedPoint layer's workspace. The editing and inOperation
            ' flags tell the Catch what has to be undone.
            ApConfigWork.Editor.StartEditing(pWP)
            editing = True
            ApConfigWork.Editor.StartOperation()
            inOperation = True

            pFeature1 = pFClass.CreateFeature
            pFeature1.Value(apNameField.index) = comid
            ' NAME holds the COMID and DESCRIPTION holds "COMID : measure", for example "22340563
            ' : 79.37643".
            pFeature1.Value(apDescField.index) = comid & " : " & measure
            pFeature1.Shape = maxGeom
            pFeature1.Store()

            pFeature2 = pFClassWP.CreateFeature
            pFeature2.Value(apNameFieldWP.index) = comid
            pFeature2.Value(apDescFieldWP.index) = comid & " : " & measure
            ' DRAINID is read from the watershed feature after its Store, which links the point to
            ' the polygon just saved.
            pFeature2.Value(apBasinField.index) = pFeature1.Value(apHydroIDField.index)
            pFeature2.Shape = pPoint
            pFeature2.Store()

            ' Both features are committed as a single operation labeled "web delineation", and the
            ' edits are then saved.
            ApConfigWork.Editor.StopOperation("web delineation")
            inOperation = False
            ApConfigWork.Editor.StopEditing(True)
            editing = False

            Dim fs As IFeatureSelection
            fs = pFLayer1
            ' The selection on each layer is replaced by the new feature, and SelectionChanged
            ' then notifies listeners of the map's selection.
            fs.Clear()
            fs.Add(pFeature1)
            fs = pFLayerWP
            fs.Clear()
            fs.Add(pFeature2)
            Dim mapEvent As ISelectionEvents
            mapEvent = m_map
            mapEvent.SelectionChanged()
            sb.Message(0) = ""
            m_activeview.Refresh()

        Catch ex As Exception
            ' The operation is aborted before editing stops without saving, so neither feature
            ' from a failed attempt is kept.
            If inOperation Then ApConfigWork.Editor.AbortOperation()
            If editing Then ApConfigWork.Editor.StopEditing(False)
            MsgBox(ex.Message, , m_caption)
        Finally
            If Not pWP Is Nothing Then
                ' Only the workspace reference is released, and pWP is reset so the release is not
                ' repeated.
                ReleaseComObject(pWP)
                pWP = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Declares the two layers and their required fields, then lets the framework resolve them
    ''' against the map, possibly with a dialog. The result goes into m_apLayers, and any failure is
    ''' shown as a message.
    ''' </summary>
    Private Sub IXDEZODelineateWp(Optional ByVal silent As Integer = 0)
        Try
            ' Without the framework's program manager no layers can be resolved, so the method
            ' stops after the message.
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim message As String
            Dim errorReturn As ApError


            Dim iDebugLevel As Integer
            ' Any non-zero program debug level becomes 1, so the verify setting is always 0 or 1.
            iDebugLevel = IIf(ApConfigBasic.ProgDebugLevel = 0, 0, 1)
            '---------------------------------------------
            'Set data layers we want for this operation
            '---------------------------------------------
            Dim layerCol As ApLayers
            layerCol = New ApLayers

            Dim m_apLayer As ApLayer
            Dim apField As ApField

            ' WatershedPoint is a simple point feature layer that may be created or appended to,
            ' and it must have the four fields listed below.
            m_apLayer = layerCol.Create("WatershedPoint", False, ApLayer.ApLayerType.FeatureLayer, _
                                        ApLayer.ApLayerCreation.E_CanCreateOrAppend, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            layerCol.Add(m_apLayer, m_apLayer.TagName)
            With m_apLayer.Fields
                apField = .Create("HYDROID", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger)
                .Add(apField, apField.TagName)
                apField = .Create("DRAINID", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger)
                .Add(apField, apField.TagName)
                apField = .Create("NAME", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeString)
                .Add(apField, apField.TagName)
                apField = .Create("DESCRIPTION", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeString)
                .Add(apField, apField.TagName)

            End With

            ' Watershed is a simple polygon feature layer with HYDROID, NAME and DESCRIPTION, and
            ' OnMouseUp writes all three.
            m_apLayer = layerCol.Create("Watershed", False, ApLayer.ApLayerType.FeatureLayer, _
                                        ApLayer.ApLayerCreation.E_CanCreateOrAppend, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)

            layerCol.Add(m_apLayer, m_apLayer.TagName)
            With m_apLayer.Fields
                apField = .Create("HYDROID", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger)
                .Add(apField, apField.TagName)
                apField = .Create("NAME", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeString)
                .Add(apField, apField.TagName)
                apField = .Create("DESCRIPTION", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeString)
                .Add(apField, apField.TagName)

            End With
            '---------------------------------------------
            'Make sure we got our data layer
            'otherwise exit
            '---------------------------------------------
            Dim dCol As dCollection
            ' The settings collection is keyed by resource strings and carries the title, help
            ' file path, help topic, verify level, map name and configuration node to the layer
            ' lookup.
            dCol = New dCollection
            dCol.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Title))
            dCol.Add(ApConfig.AppPath() & ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName))
            dCol.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))
            dCol.Add(iDebugLevel, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Verify))
            dCol.Add(0, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Verify))
            dCol.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_MapName))
            dCol.Add(ApConfig.ConfigNodeName("StreamStats.xml"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_ConfigNodeName))
            dCol = ApConfigWork.apProgMgr.GetApLayersByCollection(layerCol, dCol)

            ' A Nothing result means the lookup itself failed, which is reported through the Catch
            ' below.
            If dCol Is Nothing Then
                message = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(message)
            End If

            ' The returned collection holds the resolved layers at index 0 and an error at index
            ' 1.
            m_apLayers = dCol.GetValue(0)
            If m_apLayers Is Nothing Then
                errorReturn = dCol.GetValue(1)
                If Not errorReturn Is Nothing Then
                    message = "Problem with input themes.  Operation cancelled!"
                    ' An error whose Message is "20000" is passed over without a dialog, and
                    ' m_apLayers is left as Nothing.
                    If (errorReturn.Message <> "20000") Then
                        message = errorReturn.ToString & " " & message
                        Throw New ApplicationException(message)
                    End If
                End If
            ElseIf m_apLayers.Count = 0 Then
                message = "Problem with input layers,Operation cancelled!"
                Throw New ApplicationException(message)
            End If
        Catch ex As Exception
            ' Any failure here is only shown, so m_apLayers may still be unset when OnMouseUp
            ' runs.
            MsgBox(ex.Message, MsgBoxStyle.Information, "IXDEZODelineateWp")
        End Try
    End Sub
End Class
