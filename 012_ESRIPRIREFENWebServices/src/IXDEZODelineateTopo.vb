' Runs as an ArcMap tool that delineates the watershed upstream of a clicked map point through two
' web services and saves the result as a polygon feature and a point feature. Clicking the tool
' runs OnClick, which refreshes the map handles and calls IXDEZODelineateWp to resolve the
' WatershedPoint and Watershed layers, with their required fields, into m_apLayers. A left mouse
' press stores the map point in m_point and draws a marker. The mouse release projects that point
' to a geographic system, asks the point indexing service for a COMID and measure, fetches the
' upstream catchment as GeoJSON wrapped in a JSONP callback, and builds one polygon from it. After
' the user confirms, both features are written in one edit operation and become the selection, so
' OnMouseUp depends on OnClick and a left press having run first.
Imports System.ComponentModel
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display

Imports ESRI.PRIREFEN.ApFramework



<ComClass(IXDEZODelineateTopo.ClassId, IXDEZODelineateTopo.InterfaceId, IXDEZODelineateTopo.EventsId), _
ProgId("ESRI.PRIREFEN.WebServices.IXDEZODelineateTopo")> _
Public NotInheritable Class IXDEZODelineateTopo
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COMRegionl"
    ''' <summary>
    ''' Builds the key "HKEY_CLASSES_ROOT\CLSID\{guid}" from the type's GUID (the doubled braces
    ''' print literal braces) and adds that class to the ArcMap commands component category, which
    ''' is how ArcMap finds the tool.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Mirrors ArcGISCategoryRegistration with the same key, taking the class out of the ArcMap
    ''' commands category again.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' Called when the assembly is registered for COM; ComVisible(False) keeps the helper itself
    ''' off the COM interface.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Called on COM unregistration and undoes what RegisterFunction did.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub
#End Region

    ''' <summary>
    ''' These GUIDs feed the ComClass attribute on the class, and ClassId is the CLSID that the
    ''' category registration writes under, so changing it orphans any existing registration.
    ''' </summary>
    Public Const ClassId As String = "2da0e097-2878-41c4-9601-aacd0741ad97"
    Public Const InterfaceId As String = "081f8f8d-8bb8-4e25-ad03-08d14d0d9645"
    Public Const EventsId As String = "2ab2e88a-d70f-4b3f-b39e-634d54ec09b5"

    ''' <summary>
    ''' Set once in OnCreate from the hook; OnClick re-reads the document and focus map through it
    ''' on every click.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    ''' <summary>
    ''' m_activeview, m_graphCon, m_disp and m_dispTrans are captured in OnClick and used by the
    ''' mouse handlers, so they are Nothing until the tool has been clicked at least once.
    ''' </summary>
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_globaldatapath As String
    Private m_networkdatapath As String
    Private m_activenode As String

    Private m_helpTopic As String

    Private m_utilsGen As ApUtilsGen

    Private m_pointCol As IPointCollection
    ''' <summary>
    ''' The last left-press location in map coordinates; OnMouseDown writes it and OnMouseUp reads
    ''' it, which is the only link between the two events.
    ''' </summary>
    Private m_point As IPoint
    Private m_graphCon As IGraphicsContainer
    Private m_disp As IScreenDisplay
    Private m_dispTrans As IDisplayTransformation

    Private m_title As String

    ''' <summary>
    ''' Holds the layers tagged WatershedPoint and Watershed as resolved by IXDEZODelineateWp;
    ''' OnMouseUp looks both up by tag.
    ''' </summary>
    Private m_apLayers As ApLayers

    ''' <summary>
    ''' Sets the caption, category, tooltip and name the framework shows, then loads the button
    ''' bitmap and map cursor from embedded resources named after the class plus .bmp and .cur.
    ''' </summary>
    Public Sub New()


        m_category = "EPAWS"  'localizable text
        m_caption = "Delineate using IXDEZO Web Service"  'localizable text 
        m_message = ""  'localizable text 
        m_toolTip = "Delineate using IXDEZO Web Service"  'localizable text 
        m_name = MyBase.GetType().Name  'unique id name, avoid conflicts with other buttons, wherever possible, compound your class name

        Try
            'Assumes a bitmap of the button image and cursor for map is embedded as a resource in "ArcObjects Icons" in the same namespace as this class.

            Dim bmpname As String = MyBase.GetType().Name & ".bmp"
            Me.m_bitmap = New Bitmap(MyBase.GetType(), bmpname)
            m_cursor = New System.Windows.Forms.Cursor(MyBase.GetType(), MyBase.GetType().Name & ".cur")
        Catch ex As Exception
            ' A missing resource is only traced, so the tool still loads, just without its image
            ' or custom cursor.
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try

    End Sub

    ''' <summary>
    ''' Runs once when the framework creates the tool; with a Nothing hook no field is set and
    ''' m_enabled keeps its base value.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_app = hook
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_utilsGen = ApConfigWork.apProgMgr.pUtils

            ' The shared configuration file is loaded only when no earlier tool has loaded it, so
            ' repeated creations reuse the same settings.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                Call ApConfig.init(m_app, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' if you want to add help to this object
            m_helpFile = ApConfig.helpFileName

            m_helpTopic = "Delineate using IXDEZO Web Service"

            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
            ' Spaces become underscores, e.g. "::/ARCHYDRO_rtf/Delineate_using_IXDEZO_Web_Service".
            m_helpTopic = "::/ARCHYDRO_rtf/" & Replace(Trim(m_helpTopic), " ", "_")
            ' The numeric help ID goes with the compiled help topic path built just above.
            m_helpID = 259

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                ' Only an ArcMap host enables the tool; any other host gets it disabled.
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each click re-reads the document and focus map because the user may have switched maps since
    ''' the last click, then captures the view helpers the mouse handlers need and resolves the
    ''' layers.
    ''' </summary>
    Public Overrides Sub OnClick()
        m_doc = m_app.Document
        m_map = m_doc.FocusMap
        ' The focus map is used as the active view, so extent changes and refreshes later apply to
        ' the map's own view.
        m_activeview = m_map
        m_mousecursor = New MouseCursor
        m_mousecursor.SetCursor(ESRI.ArcGIS.Framework.esriMouseCursor.esriMCHourglass)
        m_graphCon = m_activeview.GraphicsContainer
        m_disp = m_activeview.ScreenDisplay
        m_dispTrans = m_disp.DisplayTransformation
        ' If layer resolution fails, a message is shown and m_apLayers may be left Nothing or keep
        ' its value from an earlier click; a Nothing value makes the next mouse release fail
        ' inside its Try and show the exception.
        IXDEZODelineateWp(0)

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        ' Errors here are swallowed silently, so a failed conversion leaves m_point at its
        ' previous value and the next release uses that older point.
        Try
            ' Only the left button (1) sets the point. Each press replaces it and adds a marker
            ' named IXDEZOPointDel, which is removed when the watershed is saved.
            If Button = 1 Then
                'convert x,y to map coordinates
                m_point = m_dispTrans.ToMapPoint(X, Y)
                ' m_pointCol is rebuilt on every press and only ever holds the latest point.
                m_pointCol = New ESRI.ArcGIS.Geometry.Multipoint
                m_pointCol.AddPoint(m_point)
                ' The marker is drawn with the name IXDEZOPointDel so that OnMouseUp can remove it
                ' by name once the user answers the save prompt.
                ApConfigWork.apProgMgr.pUtils.AddGraphicPoint(m_point, m_map, 6, Nothing, 0, "IXDEZOPointDel", False, 0, False)
                m_activeview.Refresh()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

    ''' <summary>
    ''' This runs for any button and uses m_point from the last left-button press. It depends on
    ''' m_apLayers having been filled by IXDEZODelineateWp when the tool was clicked.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim m_pointGeo As IPoint
        Dim pStatusBar As IStatusBar = Nothing
        Dim sComId As String = ""
        Dim sFMeasure As String = ""
        Dim pWS As IWorkspace
        Dim sPoint As String
        Dim pPointSpatialRef As ISpatialReference2
        Dim pDataSpatialRef As ISpatialReference2
        Dim pFeatCl As IFeatureClass
        Dim pLayer As ApLayer
        Dim pFeatLayer As IFeatureLayer
        Dim pFeature As IFeature
        Dim pWatFeat As IFeature
        Dim pAPField As ApField
        Dim pAPFieldDesc As ApField
        Dim pFeatClWatSh As IFeatureClass
        Dim pLayerWatSh As ApLayer
        Dim pFeatLayerWatSh As IFeatureLayer
        Dim pAPFieldSinu As ApField
        Dim pEnv As IEnvelope
        ' These flags record how far the edit session got, so the Catch aborts the operation and
        ' discards edits only when they were actually started.
        Dim bEditing As Boolean = False
        Dim bInOperation As Boolean = False
        Try

            Dim sRestUrl As String
            Dim sRestUrlNav As String
            Dim sMaxUpstreamDist As String

            Dim sPointUrl As String
            Dim sMessage As String = ""
            ' Guards the case where a release arrives before OnClick has created the cursor
            ' object.
            If m_mousecursor Is Nothing Then
                m_mousecursor = New MouseCursor
            End If
            m_mousecursor.SetCursor(ESRI.ArcGIS.Framework.esriMouseCursor.esriMCHourglass)
            'call point indexing 
            'http://ofmpub.ixdezo.gov/waters10/WATERS_SERVICES.PointIndexingService?pGeometry=POINT(-109.92402 46.78858)
            sRestUrl = ""
            ' Each service setting follows the same pattern: a built-in default, replaced by the
            ' EPAWSDelineation entry of the configuration node, and restored to the default when
            ' the lookup throws or returns an empty string.
            sRestUrl = "http://ofmpub.ixdezo.gov/waters10/WATERS_SERVICES.PointIndexingService"
            Try
                sRestUrl = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), _
                                                                   "EPAWSDelineation", _
                                                                   "EPAWSPointIndexing", _
                                                                   "", _
                                                                   "")
            Catch ex As Exception
                sRestUrl = ""
            End Try
            If sRestUrl = "" Then
                sRestUrl = "http://ofmpub.ixdezo.gov/waters10/WATERS_SERVICES.PointIndexingService"
            End If
            sPointUrl = sRestUrl

            'get navigation delineation service url
            sRestUrlNav = ""
            sRestUrlNav = "http://ofmpub.ixdezo.gov/waters10/WATERS_SERVICES.NavigationDelineationService"
            Try
                sRestUrlNav = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), _
                                                                   "EPAWSDelineation", _
                                                                   "EPAWSDelineationEndPoint", _
                                                                   "", _
                                                                   "")
            Catch ex As Exception
                sRestUrlNav = ""
            End Try
            If sRestUrlNav = "" Then
                sRestUrlNav = " http://ofmpub.ixdezo.gov/waters10/WATERS_SERVICES.NavigationDelineationService"
            End If

            'get max upstream distance
            sMaxUpstreamDist = ""
            Try
                sMaxUpstreamDist = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), _
                                                                   "EPAWSDelineation", _
                                                                   "MaxUpstreamDistance", _
                                                                   "", _
                                                                   "")
            Catch ex As Exception
                sMaxUpstreamDist = ""
            End Try
            ' IsNumeric is checked first so CDbl never sees text; "abc", "0" and "-5" all fall
            ' back to 10000, while "250" is kept as it is.
            If Not (IsNumeric(sMaxUpstreamDist) AndAlso CDbl(sMaxUpstreamDist) > 0) Then
                sMaxUpstreamDist = CStr(10000)
            End If

            'get datasets
            pLayer = m_apLayers.GetApLayerByTagName("WatershedPoint")
            ' A missing tag or a Nothing m_apLayers throws here and ends in the outer Catch before
            ' any request is sent.
            pFeatLayer = pLayer.pLayer
            pFeatCl = pFeatLayer.FeatureClass
            'update FldsIdx

            pLayer.Fields.UpdateFieldsIndex(pFeatCl)
            Dim pDataset As IDataset = DirectCast(pFeatCl, IDataset)

            'get also watershed layer
            pLayerWatSh = m_apLayers.GetApLayerByTagName("Watershed")
            pFeatLayerWatSh = pLayerWatSh.pLayer
            pFeatClWatSh = pFeatLayerWatSh.FeatureClass
            'update FldsIdx

            pLayerWatSh.Fields.UpdateFieldsIndex(pFeatClWatSh)
            pWS = pDataset.Workspace

            'point projection
            pDataSpatialRef = DirectCast(pFeatClWatSh, IGeoDataset).SpatialReference
            If Not m_map Is Nothing Then
                pPointSpatialRef = m_map.SpatialReference
            End If
            ' The clicked point is read in the map's reference; when the map has none, it is
            ' assumed to already be in the data reference.
            If pPointSpatialRef Is Nothing Then
                pPointSpatialRef = pDataSpatialRef
            End If
            pStatusBar = m_app.StatusBar
            pStatusBar.Message(0) = "Sending request to IXDEZO Point Indexing Service..."

            m_mousecursor.SetCursor(ESRI.ArcGIS.Framework.esriMouseCursor.esriMCHourglass)
            ' A fresh point copies X and Y, so projecting it leaves m_point unchanged for later
            ' use.
            m_pointGeo = New ESRI.ArcGIS.Geometry.Point
            m_pointGeo.X = m_point.X
            m_pointGeo.Y = m_point.Y
            m_pointGeo.SpatialReference = pPointSpatialRef
            Dim pSpatRefEnv As ISpatialReferenceFactory2
            Dim pOutSpatRef As ISpatialReference2
            pSpatRefEnv = New SpatialReferenceEnvironmentClass
            ' The service expects geographic coordinates, so the copy is projected into the
            ' geographic system the factory builds from code 4269; pOutSpatRef is reused later
            ' when the returned polygons are projected.
            pOutSpatRef = pSpatRefEnv.CreateGeographicCoordinateSystem(4269)
            m_pointGeo.Project(pOutSpatRef)

            ' Invariant culture keeps the decimal separator a dot on any user locale, and X comes
            ' before Y inside the WKT-style POINT(x y) text.
            sPoint = "POINT(" + m_pointGeo.X.ToString(System.Globalization.CultureInfo.InvariantCulture) + " " + m_pointGeo.Y.ToString(System.Globalization.CultureInfo.InvariantCulture) + ")"
            Dim sUrl As String
            sUrl = sPointUrl & "?pGeometry=" & sPoint

            'get the point indexing
            Dim myWebClient As New System.Net.WebClient()
            Dim pageData As String = ""
            Try
                ' Only WebException is caught here; a parse failure or a missing key falls through
                ' to the outer Catch, which shows the full exception.
                pageData = myWebClient.DownloadString(sUrl)
                m_mousecursor.SetCursor(ESRI.ArcGIS.Framework.esriMouseCursor.esriMCHourglass)
                pStatusBar.Message(0) = "Processing results from IXDEZO Point Indexing Service..."
                'Get values
                Dim jsonResponse As Jayrock.Json.JsonObject = Jayrock.Json.Conversion.JsonConvert.Import(pageData.ToString())
                Dim JsonO As Jayrock.Json.JsonObject
                JsonO = jsonResponse("output")
                ' A reply without an output object is treated as a service-side problem, and its
                ' message is taken from status.status_message, or a generic text when that is
                ' empty.
                If JsonO Is Nothing Then
                    sMessage = DirectCast(jsonResponse("status"), Jayrock.Json.JsonObject)("status_message")
                    If sMessage = "" Then
                        sMessage = "Point indexing Service did not return any data."
                    End If
                    MsgBox(sMessage, MsgBoxStyle.OkOnly, m_caption)
                    Exit Sub
                End If
                ' Each flowline overwrites the previous values, so the last entry carrying a key
                ' wins; if only the first of two entries has fmeasure, that measure stays while
                ' comid comes from the second.
                For Each pVal As Object In DirectCast(JsonO("ary_flowlines"), Jayrock.Json.JsonArray).ToArray
                    Dim jsonA As Jayrock.Json.JsonObject = pVal
                    If Not jsonA("comid") Is Nothing Then
                        sComId = (jsonA("comid")).ToString
                    End If
                    If Not jsonA("fmeasure") Is Nothing Then
                        sFMeasure = (jsonA("fmeasure")).ToString
                    End If
                Next
            Catch ex As WebException
                MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End Try
            ' Both a COMID and a measure are needed for the navigation request, so either one
            ' missing stops the tool before anything is drawn or saved.
            If sComId = "" Then
                MsgBox("COMID could not be retrieved.", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            If sFMeasure = "" Then
                MsgBox("Measure could not be retrieved.", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            'now call the delineation service
            'http://ofmpub.ixdezo.gov/waters10/nav.Service?pNavigationType=UT&pStartComid=7885972&pStartMeasure=0.08054&pMaxDistance=20&pMaxTime=&pAggregationFlag=true&pOutputFlag=FEATURE&pFeatureType=CATCHMENT_TOPO&optCache=1269303461090&optOutGeomFormat=GEOJSON&optJSONPCallback=success

            pStatusBar.Message(0) = "Sending request to IXDEZO Navigation Delineation Service for COMID=" & sComId & " and measure=" & sFMeasure & "..."

            ' Requests upstream navigation from the COMID at the measure, limited by
            ' sMaxUpstreamDist, with aggregated catchment features returned as GeoJSON inside a
            ' callback named success, which is why the reply is unwrapped below.
            sUrl = sRestUrlNav & "?pNavigationType=UT" & _
                                 "&pStartComid=" & sComId & _
                                 "&pStartMeasure=" & sFMeasure & _
                                 "&pMaxDistance=" & sMaxUpstreamDist & _
                                 "&pMaxTime=" & _
                                 "&pAggregationFlag=true" & _
                                 "&pOutputFlag=FEATURE" & _
                                 "&pFeatureType=CATCHMENT_TOPO" & _
                                 "&optCache=1269303461090" & _
                                 "&optOutGeomFormat=GEOJSON" & _
                                 "&optJSONPCallback=success"

            m_mousecursor.SetCursor(ESRI.ArcGIS.Framework.esriMouseCursor.esriMCHourglass)
            pageData = ""
            ' A new WebClient is created for the second request rather than reusing the first.
            myWebClient = New System.Net.WebClient()
            Try
                pageData = myWebClient.DownloadString(sUrl)
            Catch ex As WebException
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End Try
            pStatusBar.Message(0) = "Processing results from IXDEZO Navigation Delineation Service..."
            Dim iPos As Integer
            Dim iPosB As Integer
            ' The navigation request asks for a JSONP reply wrapped as success(...). InStr is
            ' 1-based, and iPos and iPosB are the first "(" and the last ")". For
            ' "success({...})" of length n, "(" is at 8 and ")" is at n, so Left keeps n-1
            ' characters and Right then keeps the n-9 characters between the brackets, which is
            ' the bare JSON.
            iPos = InStr(pageData, "(")
            iPosB = InStrRev(pageData, ")")
            ' This is only a warning. Processing continues with the text between the first "("
            ' and the last ")".
            If iPosB <> pageData.Length Then
                MsgBox("last parenthesis issue")
            End If
            If iPos > 0 AndAlso iPosB > iPos Then
                pageData = Left(pageData, iPosB - 1)
                pageData = Right(pageData, iPosB - 1 - iPos)
            End If
            Dim byteArray() As Byte
            byteArray = New System.Text.ASCIIEncoding().GetBytes(pageData)
            Dim stream As New IO.MemoryStream(byteArray)
            Dim jsonrootobject As Jayrock.Json.JsonObject
            Dim jsonoutput As Jayrock.Json.JsonObject
            Dim jsonShape As Jayrock.Json.JsonObject
            Dim Shapetype As String
            Dim JsonArr As Jayrock.Json.JsonArray
            Dim jsonArr2 As Jayrock.Json.JsonArray
            Dim jsonArr3 As Jayrock.Json.JsonArray
            ' output.shape.type decides how deeply the coordinates array is nested and so which
            ' loop below reads it.
            jsonrootobject = Jayrock.Json.Conversion.JsonConvert.Import(pageData.ToString)
            jsonoutput = jsonrootobject("output")
            jsonShape = jsonoutput("shape")

            Shapetype = jsonShape("type").ToString

            JsonArr = jsonShape("coordinates")
            Dim pGeomColl As IGeometryCollection
            Dim pWSPolygons As IGeometryBag
            Dim pWsBndryGeo As IGeometry
            pWSPolygons = Nothing
            pGeomColl = Nothing
            pWsBndryGeo = Nothing
            ' The bag collects one projected polygon per ring read, all in the data reference, so
            ' they can be unioned later.
            pWSPolygons = New GeometryBag
            pWSPolygons.SpatialReference = pDataSpatialRef
            pGeomColl = DirectCast(pWSPolygons, IGeometryCollection)
            ' longestLenPol is the vertex count of the longest ring so far, and pWsBndryGeo is its
            ' polygon, which is the fallback result when no union is produced.
            Dim longestLenPol As Integer
            longestLenPol = 0

            pStatusBar.Message(0) = "Building watershed polygon from vertices..."
            ' For MULTIPOLYGON the nesting is coordinates[part][ring][vertex], and only ring 0 of
            ' each part is read, so any later rings in a part are not used.
            If Trim(UCase(Shapetype)) = "MULTIPOLYGON" Then
                For Each jsonPart As Jayrock.Json.JsonArray In JsonArr

                    Dim watershedPol As IPolygon
                    Dim wsPtColl As IPointCollection
                    'here jsonarr=JsonArr [][][] and  need to extract to jsonArr3 =JsonArr(i,j,k)
                    watershedPol = New Polygon
                    wsPtColl = DirectCast(watershedPol, IPointCollection)
                    jsonArr2 = jsonPart(0)
                    For Each jsonArr3 In jsonArr2
                        ' Null vertex entries are skipped instead of failing the whole parse.
                        If Not jsonArr3 Is Nothing Then
                            Dim sYcoord As String
                            Dim sXcoord As String
                            Dim ptGeo As IPoint
                            ' GeoJSON puts X at index 0 and Y at index 1. The strings are
                            ' converted to Double before PutCoords.
                            sYcoord = (jsonArr3(1)).ToString
                            sXcoord = (jsonArr3(0)).ToString
                            ptGeo = New ESRI.ArcGIS.Geometry.Point
                            ptGeo.PutCoords(Double.Parse(sXcoord, System.Globalization.CultureInfo.InvariantCulture), Double.Parse(sYcoord, System.Globalization.CultureInfo.InvariantCulture))
                            wsPtColl.AddPoint(ptGeo)
                        End If

                    Next
                    Dim pWSPoly As IGeometry
                    ' The polygon returned by ApConfigWS.doProjection, given the data and
                    ' geographic references, is what gets simplified, bagged and possibly stored.
                    pWSPoly = ApConfigWS.doProjection(watershedPol, pDataSpatialRef, pOutSpatRef)
                    Try
                        With DirectCast(pWSPoly, ITopologicalOperator2)
                            ' Setting IsKnownSimple to False makes Simplify actually rework ring
                            ' orientation and self-intersections; if it throws, the error is only
                            ' shown and the unsimplified polygon is still added.
                            .IsKnownSimple = False
                            .Simplify()
                        End With
                    Catch ex As Exception
                        MsgBox(ex.ToString())
                    End Try
                    pGeomColl.AddGeometry(pWSPoly)
                    'now check this geometry if longest
                    Dim lenPi As Integer
                    ' Worked example: parts whose rings have 120 and 45 vertices leave the
                    ' 120-vertex polygon as pWsBndryGeo; with equal counts the earlier ring is
                    ' kept because the test is strictly greater.
                    lenPi = jsonArr2.Length
                    If lenPi > longestLenPol Then
                        longestLenPol = lenPi
                        pWsBndryGeo = pWSPoly
                    End If
                Next
            ElseIf Trim(UCase(Shapetype)) = "POLYGON" Then
                ' For POLYGON the nesting is coordinates[ring][vertex], and each ring, inner rings
                ' included, becomes its own polygon in the bag.
                For Each jsonArr2 In JsonArr

                    Dim watershedPol As IPolygon
                    Dim wsPtColl As IPointCollection

                    watershedPol = New Polygon
                    wsPtColl = DirectCast(watershedPol, IPointCollection)
                    For Each jsonArr3 In jsonArr2
                        If Not jsonArr3 Is Nothing Then
                            Dim sYcoord As String
                            Dim sXcoord As String
                            Dim ptGeo As IPoint
                            sYcoord = (jsonArr3(1)).ToString
                            sXcoord = (jsonArr3(0)).ToString
                            ptGeo = New ESRI.ArcGIS.Geometry.Point
                            ptGeo.PutCoords(Double.Parse(sXcoord, System.Globalization.CultureInfo.InvariantCulture), Double.Parse(sYcoord, System.Globalization.CultureInfo.InvariantCulture))
                            wsPtColl.AddPoint(ptGeo)
                        End If

                    Next
                    Dim pWSPoly As IGeometry
                    pWSPoly = ApConfigWS.doProjection(watershedPol, pDataSpatialRef, pOutSpatRef)
                    Try
                        With DirectCast(pWSPoly, ITopologicalOperator2)
                            .IsKnownSimple = False
                            .Simplify()
                        End With
                    Catch ex As Exception
                        MsgBox(ex.ToString())
                    End Try
                    pGeomColl.AddGeometry(pWSPoly)
                    'now check this geometry if longest
                    Dim lenPi As Integer
                    lenPi = jsonArr2.Length
                    If lenPi > longestLenPol Then
                        longestLenPol = lenPi
                        pWsBndryGeo = pWSPoly
                    End If
                Next

            End If

            ' Any other shape type adds nothing to the bag and leaves pWsBndryGeo Nothing.
            Dim pGeomBag As IEnumGeometry
            Dim pWsBndryGeoUnion As IGeometry
            Try
                If Not pGeomColl Is Nothing Then
                    ' A union is built only from two or more polygons; with one polygon
                    ' pWsBndryGeo is already that polygon, and a failed union is ignored so the
                    ' longest ring's polygon is used.
                    If pGeomColl.GeometryCount > 1 Then
                        pGeomBag = DirectCast(pWSPolygons, IEnumGeometry)
                        Dim pTopoOp As ITopologicalOperator = New ESRI.ArcGIS.Geometry.Polygon
                        pTopoOp.ConstructUnion(pGeomBag)
                        pWsBndryGeoUnion = DirectCast(pTopoOp, IGeometry)
                    End If
                End If
            Catch ex As Exception
            End Try
            ' An empty union result is not allowed to replace the longest-ring polygon.
            If Not pWsBndryGeoUnion Is Nothing Then
                If Not pWsBndryGeoUnion.IsEmpty Then
                    pWsBndryGeo = pWsBndryGeoUnion
                End If
            End If
            'now fill the geometry
            m_pointGeo.Project(pDataSpatialRef) 'put back in data projection 

            If Not pWsBndryGeo Is Nothing Then
                If Not pWsBndryGeo.IsEmpty Then
                    pStatusBar.Message(0) = "Setting extent..."
                    pEnv = pWsBndryGeo.Envelope
                    If Not pEnv Is Nothing Then
                        ' With asRatio True both sides are scaled by 1.2 around the centre, so an
                        ' extent 1000 units wide becomes 1200, leaving a margin of 100 on each
                        ' side.
                        pEnv.Expand(1.2, 1.2, True)
                        m_activeview.Extent = pEnv
                    End If
                End If
            End If
            pStatusBar.Message(0) = "Adding graphics..."

            'add geometry graphic  - This way smaller polygons get filled too.
            m_utilsGen.AddGraphicPolygon(pWsBndryGeo, m_map, esriSimpleLineStyle.esriSLSSolid, 2, Nothing, esriSimpleFillStyle.esriSFSDiagonalCross, Nothing, "InteractiveWatershed", False, 0, True)

            ' Both graphics are removed whatever the answer. Answering No saves nothing.
            Dim answer As MsgBoxResult = MsgBox("Do you want to save the watershed?", MsgBoxStyle.YesNo, m_caption)
            m_utilsGen.RemoveElementsByName(m_map, "InteractiveWatershed")
            m_utilsGen.RemoveElementsByName(m_map, "IXDEZOPointDel")
            If answer = MsgBoxResult.No Then
                m_activeview.Refresh()
                Exit Sub
            End If


            'now prepare our datasets
            ' These tags must match the fields registered for WatershedPoint in IXDEZODelineateWp.
            ' NAME and HYDROID below must match those registered for Watershed.
            pAPField = pLayer.Fields.GetApFieldByTagName("NAME")
            pAPFieldDesc = pLayer.Fields.GetApFieldByTagName("DRAINID")
            pAPFieldSinu = pLayer.Fields.GetApFieldByTagName("DESCRIPTION")

            'watershed poly
            Dim pAPFieldW As ApField
            Dim pAPFieldWG As ApField
            pAPFieldW = pLayerWatSh.Fields.GetApFieldByTagName("NAME")
            pAPFieldWG = pLayerWatSh.Fields.GetApFieldByTagName("HYDROID")

            ' The workspace comes from the point feature class, and the watershed feature is
            ' created in the same edit session, so both feature classes are expected to share that
            ' workspace.
            ApConfigWork.Editor.StartEditing(pWS)
            bEditing = True
            ApConfigWork.Editor.StartOperation()
            bInOperation = True
            ' The watershed's NAME holds the COMID, and its shape is the union or the longest-ring
            ' polygon.
            pWatFeat = pFeatClWatSh.CreateFeature
            pWatFeat.Value(pAPFieldW.index) = sComId
            pWatFeat.Shape = pWsBndryGeo
            pWatFeat.Store()
            'add point
            pFeature = pFeatCl.CreateFeature
            pFeature.Value(pAPField.index) = sComId
            ' Worked example: COMID 7885972 with measure 0.08054 gives the text "7885972 :
            ' 0.08054" in the point's DESCRIPTION field.
            pFeature.Value(pAPFieldSinu.index) = sComId & " : " & sFMeasure
            ' The point's DRAINID copies the HYDROID read from the watershed feature after it was
            ' stored, which links the point to its polygon.
            pFeature.Value(pAPFieldDesc.index) = pWatFeat.Value(pAPFieldWG.index)

            pFeature.Shape = m_pointGeo
            pFeature.Store()

            ' Ending the operation and then StopEditing(True) saves both features together.
            ApConfigWork.Editor.StopOperation("web delineation")
            bInOperation = False
            ApConfigWork.Editor.StopEditing(True)
            bEditing = False
            Dim pFeatSel As IFeatureSelection

            ' Each layer's selection is cleared and set to just the new feature, and
            ' SelectionChanged notifies listeners of the map's selection.
            pFeatSel = pFeatLayerWatSh
            pFeatSel.Clear()
            pFeatSel.Add(pWatFeat)
            pFeatSel = pFeatLayer
            pFeatSel.Clear()
            pFeatSel.Add(pFeature)
            DirectCast(m_map, ESRI.ArcGIS.Carto.ISelectionEvents).SelectionChanged()
            pStatusBar.Message(0) = ""
            m_activeview.Refresh()

        Catch ex As Exception
            ' Undoes only the stages the flags mark as started, then shows the exception.
            If bInOperation Then ApConfigWork.Editor.AbortOperation()
            If bEditing Then ApConfigWork.Editor.StopEditing(False)
            MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, m_caption)
        Finally
            ' Releases the workspace COM reference on every exit path, the early Exit Sub returns
            ' included; pWS is still Nothing when the failure came before the layers were found.
            If Not pWS Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pWS)
                pWS = Nothing
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Describes the two layers the tool needs, a WatershedPoint point layer with HYDROID, DRAINID,
    ''' NAME and DESCRIPTION and a Watershed polygon layer with HYDROID and NAME, and lets the
    ''' framework match them to map layers.
    ''' </summary>
    Private Sub IXDEZODelineateWp(ByVal silent As Integer)
        Try
            ' Without the loaded framework nothing can be resolved, so m_apLayers is left as it
            ' was.
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Sub
            End If
            Dim tmpInt As Integer
            Dim sMessage As String
            ' tmpInt is 0 when the debug level is 0 and 1 otherwise, and it is passed under the
            ' E_Verify key.
            tmpInt = IIf(ApConfigBasic.ProgDebugLevel = 0, 0, 1)
            'setup the handler for all besides - watershed layer, special fields.
            'Watershed
            Dim AplayerCollection As ApLayers
            Dim apFld As ApField

            AplayerCollection = New ApLayers
            Dim pApL As ApLayer
            ' E_CanCreateOrAppend lets the framework create the layer or append to an existing
            ' one; every field below is marked as required.
            pApL = AplayerCollection.Create("WatershedPoint", _
                                             False, _
                                             ApLayer.ApLayerType.FeatureLayer, _
                                             ApLayer.ApLayerCreation.E_CanCreateOrAppend, _
                                             Nothing, esriGeometryType.esriGeometryPoint, _
                                             esriFeatureType.esriFTSimple, _
                                             False)
            AplayerCollection.Add(pApL, pApL.TagName)
            Dim pApFields As ApFields
            pApFields = pApL.Fields
            apFld = pApFields.Create("HYDROID", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(apFld, apFld.TagName)
            apFld = pApFields.Create("DRAINID", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(apFld, apFld.TagName)
            apFld = pApFields.Create("NAME", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeString)
            pApFields.Add(apFld, apFld.TagName)

            apFld = pApFields.Create("DESCRIPTION", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeString)
            pApFields.Add(apFld, apFld.TagName)

            pApL = AplayerCollection.Create("Watershed", _
                                             False, _
                                             ApLayer.ApLayerType.FeatureLayer, _
                                             ApLayer.ApLayerCreation.E_CanCreateOrAppend, _
                                             Nothing, esriGeometryType.esriGeometryPolygon, _
                                             esriFeatureType.esriFTSimple, _
                                             False)
            AplayerCollection.Add(pApL, pApL.TagName)
            pApFields = pApL.Fields
            apFld = pApFields.Create("HYDROID", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(apFld, apFld.TagName)
            apFld = pApFields.Create("NAME", ApField.ApFieldMustExist.E_Yes, esriFieldType.esriFieldTypeString)
            pApFields.Add(apFld, apFld.TagName)

            ' The settings collection is keyed by the framework's resource strings for title, help
            ' file, help topic, verification, map name and configuration node.
            Dim resultHash As dCollection
            resultHash = New dCollection
            resultHash.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Title))
            resultHash.Add(ApConfig.AppPath() & ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName))
            resultHash.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))
            resultHash.Add(tmpInt, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Verify))
            resultHash.Add(0, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_Verify))
            resultHash.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_MapName))
            resultHash.Add(ApConfig.ConfigNodeName("StreamStats.xml"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.E_ConfigNodeName))
            ' The returned collection carries the resolved layers under key "0" and an ApError
            ' under key "1".
            resultHash = ApConfigWork.apProgMgr.GetApLayersByCollection(AplayerCollection, resultHash)
            If resultHash Is Nothing Then
                sMessage = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(sMessage)
            End If
            m_apLayers = resultHash.GetValue(CStr(0))
            If m_apLayers Is Nothing Then
                Dim pMyError As ApError = resultHash.GetValue(CStr(1))
                If Not pMyError Is Nothing Then
                    sMessage = "Problem with input themes.  Operation cancelled!"
                    ' When the error is E_OperationCancelled no exception is raised, and m_apLayers
                    ' is left Nothing.
                    If pMyError.Message <> CStr(ApConfigWork.ApErrors.E_OperationCancelled) Then
                        sMessage = pMyError.ToString & " " & sMessage
                        Throw New ApplicationException(sMessage)
                    End If
                End If
            ElseIf m_apLayers.Count = 0 Then
                ' An empty result is treated as a failure just like a Nothing one.
                sMessage = "Problem with input layers,Operation cancelled!"
                Throw New ApplicationException(sMessage)
            End If

        Catch ex As Exception
            ' Errors are only shown, never rethrown, so OnClick finishes and the tool stays
            ' active; m_apLayers is then left Nothing or keeps whatever it held before the
            ' failure.
            MsgBox(ex.Message, MsgBoxStyle.Information, "IXDEZODelineateWp")
        End Try

    End Sub

End Class
