' Places hydraulic element points (HEP) on the ArcMap map by mouse click, for the HEP type
' currently chosen in the shared HEP list form. It collects their attributes through an edit
' dialog. OnCreate captures the application. OnClick either hands control to the separate bridge
' tool or caches the focus map and view. OnMouseDown resolves and validates the layer set
' (building it through CreateHEPWp when needed), converts the click to a map point and calls
' CreateHEPWk. Clicks alternate between a first (upstream) and second (downstream) point, tracked
' by m_clickCount and m_pointsHash. On the second click a HEP line and a subelement table row can
' be created, and the row's HydroID is stamped on the line and on matching points. OIDs created
' during the current cycle are kept in m_deleteStringHEPPoint and m_deleteStringHEPLine so that a
' cancelled dialog can delete them again.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Windows.Forms
Imports System.Xml
''' <summary>
''' The three GUID arguments must stay identical to, and in the same order as, the ClassId,
''' InterfaceId and EventsId constants below, so that the COM class, its interface and its events
''' register under the same identifiers.
''' </summary>
<Microsoft.VisualBasic.ComClass("dfc92320-7769-4859-84cf-2d5803e23ecc", "acefea58-831a-40bf-94b3-82416d9d145a", "69134342-a8d0-4733-aff5-9c5162962f13")> _
Public Class CreateHEP
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    ''' <summary>
    ''' These constants are the single source of the COM identifiers used by the ComClass attribute;
    ''' changing one without the attribute splits registration.
    ''' </summary>
    Public Const ClassId As String = "dfc92320-7769-4859-84cf-2d5803e23ecc"
    Public Const InterfaceId As String = "acefea58-831a-40bf-94b3-82416d9d145a"
    Public Const EventsId As String = "69134342-a8d0-4733-aff5-9c5162962f13"
#End Region

    ''' <summary>
    ''' Set only in OnCreate and only when the hook is an ArcMap application; every other member
    ''' reaches the document, display and command bars through it.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    ''' <summary>
    ''' Refreshed from the document's focus map on each activation in OnClick. CreateHEPWp reads its
    ''' name and CreateHEPWk hands it to the edit forms, so OnClick must run before the first mouse
    ''' click.
    ''' </summary>
    Private m_map As ESRI.ArcGIS.Carto.IMap

    ''' <summary>
    ''' Created in OnClick; CreateHEPWk changes the cursor through it after the attribute dialog is
    ''' accepted.
    ''' </summary>
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor

    Private m_apConfigLANVANEX As ApConfigLANVANEX
    ''' <summary>
    ''' Shared helper used to split a qualified dataset name, open tables by name, copy domains
    ''' between workspaces and create a table from an ApLayer definition.
    ''' </summary>
    Private m_utilsGen As New PRIREFEN.ApFramework.ApUtilsGen
    ''' <summary>
    ''' The focus map viewed as its active view; CreateHEPWk refreshes it in its Finally block and
    ''' again after restoring selections.
    ''' </summary>
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView

    ''' <summary>
    ''' Map-space location of the latest left click. OnMouseDown writes it and CreateHEPWk reads it
    ''' for the elevation lookup, snapping, the point geometry and the stored from/to points.
    ''' </summary>
    Private m_point As ESRI.ArcGIS.Geometry.IPoint
    ''' <summary>
    ''' Resolved layer set passed ByRef to CreateHEPWp, which may replace it or set it to Nothing.
    ''' It stays cached across clicks until Deactivate clears it.
    ''' </summary>
    Private m_apLayers As PRIREFEN.ApFramework.ApLayers
    Private m_helpTopic As String

    ''' <summary>
    ''' Counts clicks in the current placement cycle: an odd value is a first (upstream) click and
    ''' an even value a second (downstream) click. It is decremented when a first-click dialog is
    ''' cancelled and reset to 0 for WEIR.
    ''' </summary>
    Private m_clickCount As Integer

    ''' <summary>
    ''' Holds the "FromPoint" of the first click and the "ToPoint" of the second. A new table is
    ''' created on every odd click, so a stale ToPoint never survives into a new cycle.
    ''' </summary>
    Private m_pointsHash As Hashtable

    ''' <summary>
    ''' Created on each odd click and shown on the following even click for the subelement table
    ''' attributes, then disposed and cleared.
    ''' </summary>
    Private m_subElemEditAttributesForm As frmEditAttributes

    ''' <summary>
    ''' Unique-ID generator created lazily from its ProgID in CreateHEPWk; it supplies the HYDROID
    ''' of each new subelement row.
    ''' </summary>
    Private m_uidMgr As ApUniqueIDMgr.ApUIDGen
    ''' <summary>
    ''' SQL IN list under construction, holding OIDs of HEP points created in this cycle without the
    ''' closing parenthesis. For example, OIDs 12 and 15 give "(12,15", which becomes "(12,15)" only
    ''' when it is used for a delete. It is reset to empty once committed or deleted.
    ''' </summary>
    Private m_deleteStringHEPPoint As String
    ''' <summary>
    ''' Same open IN-list format as the point list, but for HEP line features created in this cycle;
    ''' used to delete them when the subelement dialog is cancelled.
    ''' </summary>
    Private m_deleteStringHEPLine As String
    ''' <summary>
    ''' The editor viewed as its snap environment; the clicked point is snapped through it before it
    ''' becomes the shape of the new point feature.
    ''' </summary>
    Private m_snapEnv As ISnapEnvironment
    ''' <summary>
    ''' Tells the edit form whether the current point is the upstream one. It is true on odd clicks
    ''' and forced true for every type other than PIPE and BARREL.
    ''' </summary>
    Private m_isUpstream As Boolean

    ''' <summary>
    ''' Sets the command's captions and cursor. A failure while loading the bitmap is reported in a
    ''' message box rather than thrown, so the tool object is still created.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "Create HEP"
            m_category = "AHConnectivity"
            m_message = "Create HEP"
            m_toolTip = "Create HEP"
            m_name = "CreateHEP"

            ' The manifest resource name must match the embedded bitmap's full resource name
            ' exactly; if it does not, this line fails and the catch below shows the warning.
            m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("ESRI.PRIREFEN.AHConnectivity.hep.bmp"))
            m_cursor = Cursors.Cross
            m_helpID = 227
        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub


    ''' <summary>
    ''' Only an ArcMap application hook is accepted. For any other hook m_app stays Nothing and
    ''' later calls through it fail inside their own handlers.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
                m_helpFile = ApConfigLANVANEX.helpFileName
                m_helpTopic = "Create HEP"

                ' The help topic is first set to the plain caption text and then turned into the
                ' framework's topic form by ApConfigBasic.
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
            End If

        Catch ex As Exception
            MsgBox("ApTool creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Activation. For BRIDGE types, control passes to the bridge tool and this tool's map fields
    ''' are not refreshed. For all other types, the focus map, view and cursor are cached for the
    ''' mouse handler.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim cmdBar As ESRI.ArcGIS.Framework.ICommandBar
        Dim cmdUID As New ESRI.ArcGIS.esriSystem.UIDClass
        Try
            ' Compared with StartsWith, which is case-sensitive, so only list text that begins
            ' with upper-case "BRIDGE" switches tools.
            If (ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text.StartsWith("BRIDGE")) Then
                Dim cmdBars As ESRI.ArcGIS.Framework.ICommandBars = m_app.Document.CommandBars
                Dim cmdItems(1) As ESRI.ArcGIS.Framework.ICommandItem
                ' A shortcut-menu command bar is created only as a container so the bridge command
                ' can be instantiated from its ProgID and made the current tool; the method then
                ' returns at once.
                cmdBar = cmdBars.Create("HEP", esriCmdBarType.esriCmdBarTypeShortcutMenu)
                cmdUID.Value = "ESRI.PRIREFEN.AHConnectivity.CreateHEPBridge"
                cmdItems(0) = cmdBar.Add(cmdUID)
                m_app.CurrentTool = cmdItems(0)
                Return
            End If

            ' The focus map is re-read on every activation so that a change of focus map between
            ' uses is picked up.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_mousecursor = New MouseCursor
            ' The map object also implements IActiveView, so the same object serves as the view
            ' that is refreshed after edits.
            m_activeview = m_map
        Catch ex As Exception
            ApConfigBasic.ShowMsg(m_caption & " activation failure:" & vbNewLine & Me.GetType().ToString & vbNewLine & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Always enabled; layer and framework checks are deferred until the first click.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Both Tooltip and Message compare the HEP list text case-insensitively. Only PIPE and BARREL
    ''' get the two-click upstream/downstream instruction.
    ''' </summary>
    Public Overrides ReadOnly Property Tooltip() As String
        Get
            'Localizable text
            If StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "PIPE", CompareMethod.Text) = 0 Or _
             StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "BARREL", CompareMethod.Text) = 0 Then
                Return "For PIPE and BARREL, First Click = Upstream Invert, Second Click = Downstream Invert"
            Else
                Return "Click on a point to create HEP"
            End If

        End Get
    End Property
    Public Overrides ReadOnly Property Message() As String
        Get
            If StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "PIPE", CompareMethod.Text) = 0 Or _
           StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "BARREL", CompareMethod.Text) = 0 Then
                Return "For PIPE and BARREL, First Click = Upstream Invert, Second Click = Downstream Invert"
            Else
                Return "Click on a point to create HEP"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Handles only the left button (1). It validates or rebuilds the layer set, converts the
    ''' screen position to a map point and delegates the rest to CreateHEPWk, showing any returned
    ''' message.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim retVal As Boolean
        Dim msg As String
        Try

            retVal = False
            If Button = 1 Then
                Try
                    ' allLayersOk is wrapped so that any exception, such as one raised while
                    ' m_apLayers is still Nothing on the first click, counts as "not OK" and
                    ' triggers a rebuild.
                    retVal = ApConfig.allLayersOk(m_apLayers, msg)
                Catch ex As Exception
                    retVal = False
                End Try
                If Not retVal Then
                    ' Rebuilds m_apLayers through the ByRef parameter. A result of Nothing means
                    ' the rebuild failed or was cancelled, and the click is dropped without a
                    ' further message.
                    CreateHEPWp(m_apLayers, 1)
                    If m_apLayers Is Nothing Then
                        retVal = False
                        Exit Sub
                    End If

                    Try
                        ' The rebuilt set is checked again; msg from this second check is what the
                        ' user sees if the layers are still unusable.
                        retVal = ApConfig.allLayersOk(m_apLayers, msg)
                    Catch ex As Exception
                        retVal = False
                    End Try
                End If
                If Not retVal Then
                    MsgBox(msg)
                    Exit Sub
                End If

                Dim displayTransformation As IDisplayTransformation
                ' The focus screen's display transformation maps pixel coordinates to map units in
                ' the current extent. The conversion must happen before CreateHEPWk, which reads
                ' m_point.
                displayTransformation = CType(m_app, ESRI.ArcGIS.ArcMapUI.IMxApplication).Display.FocusScreen.DisplayTransformation
                m_point = displayTransformation.ToMapPoint(X, Y)

                Dim i As Long
                ' CreateHEPWk returns 0 when it completes or the user cancels, and 20003 with
                ' msgReturn filled on failure. Any result other than 0 and 20000 shows that
                ' message.
                i = CreateHEPWk(m_apLayers, m_caption, msg)
                If (i <> 20000) Then
                    If (i <> 0) Then MsgBox(msg, MsgBoxStyle.Information, m_caption)
                End If
            End If
        Catch ex As Exception
            ' An exception whose message text is exactly "20000" is suppressed; any other
            ' exception text is shown to the user.
            If StrComp(ex.Message, 20000, CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the description of the layers this tool needs and asks the framework to resolve it
    ''' against the map. The layers are a RawDEM raster, the HEP point class, HydroJunction,
    ''' HydroEdge and HEP_LINE. The result is returned only through the ByRef hepLayers; errors are
    ''' shown in a box titled CreateHEPWp and not rethrown, so the caller must inspect hepLayers.
    ''' </summary>
    Private Function CreateHEPWp(ByRef hepLayers As ApLayers, ByVal silent As Integer) As Long
        Dim msg As String
        Try
            ' Without the framework's program manager nothing can be resolved. The function leaves
            ' hepLayers untouched here, so on a first click it stays Nothing and OnMouseDown
            ' stops.
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Function
            End If


            ' A fresh collection replaces whatever the caller passed in; entries are keyed by
            ' their tag names, which CreateHEPWk later uses to look them up.
            hepLayers = New PRIREFEN.ApFramework.ApLayers
            Dim newLayer As PRIREFEN.ApFramework.ApLayer = hepLayers.Create("RawDEM", True, PRIREFEN.ApFramework.ApLayer.ApLayerType.Raster_Layer, PRIREFEN.ApFramework.ApLayer.ApLayerCreation.Open_Layer)
            hepLayers.Add(newLayer, newLayer.TagName)

            ' The HEP point layer is the only entry marked Create_FeatureClass, with point
            ' geometry. Its six fields are all Must_Exist and cover the hydrocode, subtype, point
            ' type description, index count, elevation and subelement ID.
            newLayer = hepLayers.Create("HYDRAULIC_ELEMENT_POINT", True, PRIREFEN.ApFramework.ApLayer.ApLayerType.Feature_Class, PRIREFEN.ApFramework.ApLayer.ApLayerCreation.Create_FeatureClass, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            Dim layerFields As PRIREFEN.ApFramework.ApFields = newLayer.Fields
            Dim newField As PRIREFEN.ApFramework.ApField = layerFields.Create("HYDROCODE", PRIREFEN.ApFramework.ApField.ApFieldMustExist.Must_Exist, esriFieldType.esriFieldTypeString)
            layerFields.Add(newField, newField.TagName)
            newField = layerFields.Create("SUBELEMENT_TYPE", PRIREFEN.ApFramework.ApField.ApFieldMustExist.Must_Exist, esriFieldType.esriFieldTypeInteger)
            layerFields.Add(newField, newField.TagName)
            newField = layerFields.Create("POINT_TYPE_DESC", PRIREFEN.ApFramework.ApField.ApFieldMustExist.Must_Exist, esriFieldType.esriFieldTypeString)
            layerFields.Add(newField, newField.TagName)
            newField = layerFields.Create("SUBELEMENT_INDEX_CNT", PRIREFEN.ApFramework.ApField.ApFieldMustExist.Must_Exist, esriFieldType.esriFieldTypeInteger)
            layerFields.Add(newField, newField.TagName)
            newField = layerFields.Create("ELEMENTZ", PRIREFEN.ApFramework.ApField.ApFieldMustExist.Must_Exist, esriFieldType.esriFieldTypeDouble)
            layerFields.Add(newField, newField.TagName)
            newField = layerFields.Create("SUBELEMENTID", PRIREFEN.ApFramework.ApField.ApFieldMustExist.Must_Exist, esriFieldType.esriFieldTypeInteger)
            layerFields.Add(newField, newField.TagName)
            hepLayers.Add(newLayer, newLayer.TagName)

            ' HydroJunction and HydroEdge are opened rather than created, and their HYDROID and
            ' HYDROCODE fields are marked Should_Exist, unlike the Must_Exist fields of the HEP
            ' layers.
            newLayer = hepLayers.Create("HydroJunction", True, PRIREFEN.ApFramework.ApLayer.ApLayerType.Feature_Class, PRIREFEN.ApFramework.ApLayer.ApLayerCreation.Open_Layer, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            layerFields = newLayer.Fields
            newField = layerFields.Create("HYDROID", PRIREFEN.ApFramework.ApField.ApFieldMustExist.Should_Exist, esriFieldType.esriFieldTypeInteger)
            layerFields.Add(newField, newField.TagName)
            newField = layerFields.Create("HYDROCODE", PRIREFEN.ApFramework.ApField.ApFieldMustExist.Should_Exist, esriFieldType.esriFieldTypeString)
            layerFields.Add(newField, newField.TagName)
            hepLayers.Add(newLayer, newLayer.TagName)

            newLayer = hepLayers.Create("HydroEdge", True, PRIREFEN.ApFramework.ApLayer.ApLayerType.Feature_Class, PRIREFEN.ApFramework.ApLayer.ApLayerCreation.Open_Layer, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            layerFields = newLayer.Fields
            newField = layerFields.Create("HYDROID", PRIREFEN.ApFramework.ApField.ApFieldMustExist.Should_Exist, esriFieldType.esriFieldTypeInteger)
            layerFields.Add(newField, newField.TagName)
            newField = layerFields.Create("HYDROCODE", PRIREFEN.ApFramework.ApField.ApFieldMustExist.Should_Exist, esriFieldType.esriFieldTypeString)
            layerFields.Add(newField, newField.TagName)
            hepLayers.Add(newLayer, newLayer.TagName)

            ' HEP_LINE must already exist as a polyline layer; its SUBELEMENTID and HYDROCODE
            ' fields are filled when a line is drawn between two clicked points.
            newLayer = hepLayers.Create("HEP_LINE", True, PRIREFEN.ApFramework.ApLayer.ApLayerType.Feature_Class, PRIREFEN.ApFramework.ApLayer.ApLayerCreation.Open_Layer, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            layerFields = newLayer.Fields
            newField = layerFields.Create("SUBELEMENTID", PRIREFEN.ApFramework.ApField.ApFieldMustExist.Must_Exist, esriFieldType.esriFieldTypeInteger)
            layerFields.Add(newField, newField.TagName)
            newField = layerFields.Create("HYDROCODE", PRIREFEN.ApFramework.ApField.ApFieldMustExist.Must_Exist, esriFieldType.esriFieldTypeString)
            layerFields.Add(newField, newField.TagName)
            hepLayers.Add(newLayer, newLayer.TagName)

            ' Settings handed to the framework along with the layer list: dialog title, full help
            ' file path, help topic, a verify flag of 0, the focus map name and the configuration
            ' node derived from "ArcHydroTools.xml".
            Dim apC As New PRIREFEN.ApFramework.dCollection
            apC.Add(Me.m_caption, ApConfigWork.K_Title)
            apC.Add(ApConfig.AppPath() & ApConfigLANVANEX.helpFileName, ApConfigWork.K_HelpFileName)
            apC.Add(Me.m_helpTopic, ApConfigWork.K_HelpTopic)
            apC.Add(0, ApConfigWork.K_Verify)
            apC.Add(Me.m_map.Name, ApConfigWork.K_MapName)
            apC.Add(ApConfig.ConfigNodeName("ArcHydroTools.xml"), ApConfigWork.K_ConfigNodeName)

            ' The framework returns a collection whose item 0 is the resolved layer set and whose
            ' item 1, when item 0 is Nothing, may hold the error.
            apC = PRIREFEN.ApFramework.ApConfigWork.apProgMgr.GetApLayersByCollection(hepLayers, apC)

            ' A Nothing collection is thrown and caught below. In that case hepLayers keeps the
            ' locally built, unresolved set rather than Nothing.
            If apC Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                Throw New System.ApplicationException(msg)
            End If

            ' Three outcomes are handled. With a resolved set, the caller gets it. With Nothing
            ' plus an error, hepLayers becomes Nothing and only errors whose message is not
            ' "20000" are reported. With an empty set, an error is reported.
            hepLayers = apC.GetValue(0)
            If hepLayers Is Nothing Then
                Dim vErr As PRIREFEN.ApFramework.ApError = apC.GetValue(1)
                If Not vErr Is Nothing Then
                    hepLayers = Nothing
                    msg = "Problem with input themes.  Operation cancelled!"
                    If CType(vErr, System.Exception).Message <> CStr(20000) Then
                        msg = CType(vErr, System.Exception).ToString & " " & msg
                        Throw New System.ApplicationException(msg)
                    End If
                End If
            ElseIf hepLayers.Count = 0 Then
                msg = "Problem with input layers,Operation cancelled!"
                Throw New System.ApplicationException(msg)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "CreateHEPWp")
        End Try
    End Function

    ''' <summary>
    ''' Performs one click: resolves layers, fields, subtype and domains, reads the HEPDataEntry
    ''' configuration for the chosen type, enforces the selection rule, shows the attribute dialog
    ''' and stores the point. On a second click it can also add the HEP line and a subelement row
    ''' with its own dialog. It returns 0 on completion or cancel, and 20003 with msgReturn set on
    ''' failure. Finally releases COM objects and restores single selections.
    ''' </summary>
    Function CreateHEPWk(ByVal apLayers As PRIREFEN.ApFramework.ApLayers, ByVal title As String, ByRef msgReturn As String) As Long

        Dim sourceFeatureLayerHydroJunction As IFeatureLayer
        Dim sourceFeatureClassHydroJunction As IFeatureClass

        Dim sourceFeatureLayerHydroEdge As IFeatureLayer
        Dim sourceFeatureClassHydroEdge As IFeatureClass

        Dim sourceFeatureClassSubElementPoint As IFeatureClass

        Dim sourceFeatureClassHEPLine As IFeatureClass

        Dim apFieldHydrocode As PRIREFEN.ApFramework.ApField
        Dim apFieldSubElementIndexCount As PRIREFEN.ApFramework.ApField
        Dim apFieldPointTypeDesc As PRIREFEN.ApFramework.ApField

        Dim apLayerHEPPoint As PRIREFEN.ApFramework.ApLayer
        Dim apLayerHEPConfig As PRIREFEN.ApFramework.ApLayer
        Dim apLayerHEPLine As PRIREFEN.ApFramework.ApLayer
        Dim apLayerSubElemTbl As PRIREFEN.ApFramework.ApLayer

        Dim repeaterTableHEPPoint As ITable

        Dim upstreamFeature As IFeature
        Dim downstreamFeature As IFeature
        Dim assocFeature As IFeature

        Dim hepLineFeature As IFeature

        Dim sourceWorkspace As IWorkspace

        Dim cValue As Long
        Dim junctionCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim cursor2 As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim cursor3 As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim gpUtils2 As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        Dim idx As Long
        Dim codedValDom As ICodedValueDomain
        Dim selSet As ISelectionSet
        Dim selsetCount As Long
        Dim selSet2 As ISelectionSet
        Dim selsetCount2 As Long
        Dim apFieldSubElementID As PRIREFEN.ApFramework.ApField
        Dim domainSchemaWorkspace As IWorkspace
        Dim workspaceDomains As IWorkspaceDomains
        Dim workspaceDomains1 As IWorkspaceDomains
        Dim pointFeature As IFeature
        Dim ds As IDataset
        Dim rasterLayer As IRasterLayer
        Dim geoDataset As IGeoDataset
        Dim myElevation As Double
        Dim sExactMatch As String
        Dim frmEdit As frmEditAttributes
        Dim fieldDef As PRIREFEN.ApFramework.ApField
        Dim pHydroID As Object

        Try

            ' GPUtilities supplies the edit sessions opened around the direct table edits below,
            ' separate from the editor sessions started through ApConfig.
            gpUtils2 = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            ' The editor object is used through its snap environment interface; SnapPoint later
            ' moves m_point onto any snapping target.
            m_snapEnv = ApConfigWork.Editor

            ' The RawDEM raster is read later to obtain the elevation under the clicked point.
            rasterLayer = apLayers.GetApLayerByTagName("RawDEM").pLayer
            geoDataset = rasterLayer.Raster

            apLayerHEPPoint = apLayers.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
            sourceFeatureClassSubElementPoint = CType(apLayerHEPPoint.pLayer, IFeatureLayer).FeatureClass
            ' UpdateFieldsIndex binds each ApField to its position in the actual table. It must
            ' run before any ApField index is read, for example when SUBELEMENTID is stamped on
            ' matching points near the end.
            apLayerHEPPoint.Fields.UpdateFieldsIndex(CType(sourceFeatureClassSubElementPoint, ITable))

            apFieldHydrocode = apLayerHEPPoint.Fields.GetApFieldByTagName("HYDROCODE")
            apFieldSubElementIndexCount = apLayerHEPPoint.Fields.GetApFieldByTagName("SUBELEMENT_INDEX_CNT")
            apFieldSubElementID = apLayerHEPPoint.Fields.GetApFieldByTagName("SUBELEMENTID")
            apFieldPointTypeDesc = apLayerHEPPoint.Fields.GetApFieldByTagName("POINT_TYPE_DESC")


            Dim sbtypeClass As ISubtypes
            Dim sbtypeCode As Long
            sbtypeClass = sourceFeatureClassSubElementPoint
            ' The chosen HEP type is stored as a subtype, so a point class without a subtype field
            ' cannot be used and the call fails with 20003.
            If Not sbtypeClass.HasSubtype Then
                msgReturn = "Subtype field not defined for layer " & apLayerHEPPoint.Name & "."
                CreateHEPWk = 20003
                Exit Function
            End If
            Dim strSubtype As String
            strSubtype = ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text
            ds = sourceFeatureClassSubElementPoint
            sourceWorkspace = ds.Workspace
            Dim strBaseName As String = ""
            ' For remote database workspaces, GetDatasetBaseName receives the point layer name and
            ' "." as delimiter. A non-empty result gets a trailing dot and is prefixed to the
            ' subelement table name before that table is opened.
            If sourceWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                m_utilsGen.GetDatasetBaseName(apLayerHEPPoint.Name, ".", strBaseName)
                If strBaseName <> "" Then strBaseName = strBaseName & "."
            End If
            ' Converts the HEP list text into the subtype code. That code selects the subtype
            ' domain below and is replaced later if the dialog supplies a different subtype value.
            sbtypeCode = ApHydro.GDBHelper.ReturnSubTypeCode(sbtypeClass, strSubtype, sExactMatch)
            ' Additional code to find the domain
            Dim subtypeDomain As IDomain
            Dim strFC As String
            Dim strDomainName As String
            ' The POINT_TYPE_DESC domain is looked up for this subtype first. Only when none is
            ' assigned is a domain located by name and assigned.
            subtypeDomain = sbtypeClass.Domain(sbtypeCode, apFieldPointTypeDesc.Name)
            If subtypeDomain Is Nothing Then
                'First try to get it from the local Workspace
                workspaceDomains = CType(sourceWorkspace, IWorkspaceDomains)
                ' The domain name is built from the type text trimmed, upper-cased and stripped of
                ' spaces. For example, "Drop Inlet " becomes "DROPINLET" and the name becomes
                ' "dPOINTTYPE_DROPINLET". PIPE and BARREL share "dPOINTTYPE_PIPEBARREL".
                strFC = Trim(UCase(strSubtype))
                strFC = Replace(strFC, " ", "")
                If strFC = "PIPE" Or strFC = "BARREL" Then
                    strDomainName = "dPOINTTYPE_PIPEBARREL"
                Else
                    strDomainName = "dPOINTTYPE_" & strFC
                End If
                If Not workspaceDomains Is Nothing Then subtypeDomain = workspaceDomains.DomainByName(strDomainName)
                ' Falls back to the configured schema workspace. If the domain exists there, all
                ' of its domains are copied into the point's workspace so that the domain can be
                ' read from the local workspace.
                If subtypeDomain Is Nothing Then
                    'try to get it from the database which is a Geodatabase
                    domainSchemaWorkspace = ApConfigWork.apProgMgr.GetSchemaWorkspace(ApConfig.ConfigNodeName(""))
                    If Not domainSchemaWorkspace Is Nothing Then
                        subtypeDomain = CType(domainSchemaWorkspace, IWorkspaceDomains).DomainByName(strDomainName)
                        If Not subtypeDomain Is Nothing Then
                            m_utilsGen.CopyDomains(domainSchemaWorkspace, sourceWorkspace)
                        End If
                    End If
                End If
                ' The domain is read from the point's own workspace, so the object assigned to the
                ' subtype belongs to the same workspace as the feature class.
                subtypeDomain = workspaceDomains.DomainByName(strDomainName)
                If Not subtypeDomain Is Nothing Then
                    Try
                        ' Assignment errors are ignored. subtypeDomain is still used later to
                        ' translate POINT_TYPE_DESC values when the field has no domain of its
                        ' own.
                        sbtypeClass.Domain(sbtypeCode, apFieldPointTypeDesc.Name) = subtypeDomain
                    Catch ex As Exception
                        'do nothing
                    End Try
                End If
            End If


            ' Finds the HEPType element whose Name equals the list text. Its SubElementTable,
            ' Selection and HEPLine attributes drive the rest of this function, and a missing
            ' element fails with 20003.
            Dim sbTypeNode As System.Xml.XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "HEPDataEntry", "HEPTypes/HEPType[@Name='" & strSubtype & "']")
            If sbTypeNode Is Nothing Then
                msgReturn = "HEPDataEntry Node not defined for " & strSubtype & "!"
                CreateHEPWk = 20003
                Exit Function
            End If


            ' The ApLayers node holds the configured layer definitions. From it come the
            ' subelement table definition and the field lists shown in the dialogs.
            Dim ParentNode As System.Xml.XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "HEPDataEntry", "ApLayers[@TagName='ApLayers']")
            If ParentNode Is Nothing Then
                msgReturn = "HEPDataEntry/ApLayers Node not defined!"
                CreateHEPWk = 20003
                Exit Function
            End If
            Dim apLayers2 As PRIREFEN.ApFramework.ApLayers = ApConfigWork.apProgMgr.GetApLayers(ParentNode, "TagName")

            Dim subElemTableName As String
            subElemTableName = sbTypeNode.Attributes.GetNamedItem("SubElementTable").Value
            ' "None", in any letter case, means the type has no subelement table. Otherwise the
            ' table is opened by its possibly prefixed name. If it is absent, domains are copied
            ' from the schema workspace and the table is created from its ApLayer definition.
            If StrComp(subElemTableName, "None", CompareMethod.Text) <> 0 Then
                apLayerSubElemTbl = apLayers2.GetApLayerByTagName(subElemTableName)
                If Not apLayerSubElemTbl Is Nothing Then
                    subElemTableName = strBaseName & subElemTableName
                    repeaterTableHEPPoint = m_utilsGen.OpenTable(sourceWorkspace, subElemTableName)
                    If repeaterTableHEPPoint Is Nothing Then
                        domainSchemaWorkspace = ApConfigWork.apProgMgr.GetSchemaWorkspace(ApConfig.ConfigNodeName(""))
                        m_utilsGen.CopyDomains(domainSchemaWorkspace, sourceWorkspace)
                        m_utilsGen.CreateFeatureLayerFromApLayer(apLayerSubElemTbl, sourceWorkspace)
                        repeaterTableHEPPoint = apLayerSubElemTbl.pTable


                        If repeaterTableHEPPoint Is Nothing Then
                            msgReturn = "Subelement table " & subElemTableName & " associated to subtype " & strSubtype & " does not exist in workspace " & sourceWorkspace.PathName & "."
                            CreateHEPWk = 20003
                            Exit Function
                        End If
                    End If
                Else
                    msgReturn = "Subelement table ApLayer not properly defined for subelement table " & subElemTableName & "."
                    CreateHEPWk = 20003
                    Exit Function

                End If
            End If

            ' The line, junction and edge layers are bound to their tables the same way as the
            ' point layer, so that the HYDROCODE field indexes used when a line is created are
            ' valid.
            apLayerHEPLine = apLayers.GetApLayerByTagName("HEP_LINE")
            sourceFeatureClassHEPLine = CType(apLayerHEPLine.pLayer, IFeatureLayer).FeatureClass
            apLayerHEPLine.Fields.UpdateFieldsIndex(CType(sourceFeatureClassHEPLine, ITable))

            Dim apLayerHydroJunction As PRIREFEN.ApFramework.ApLayer = apLayers.GetApLayerByTagName("HydroJunction")
            sourceFeatureLayerHydroJunction = apLayerHydroJunction.pLayer
            sourceFeatureClassHydroJunction = sourceFeatureLayerHydroJunction.FeatureClass
            apLayerHydroJunction.Fields.UpdateFieldsIndex(CType(sourceFeatureClassHydroJunction, ITable))
            Dim apFieldHydroJunction_HYDROCODE As PRIREFEN.ApFramework.ApField = apLayerHydroJunction.Fields.GetApFieldByTagName("HYDROCODE")

            Dim apLayerHydroEdge As PRIREFEN.ApFramework.ApLayer = apLayers.GetApLayerByTagName("HydroEdge")
            sourceFeatureLayerHydroEdge = apLayerHydroEdge.pLayer
            sourceFeatureClassHydroEdge = sourceFeatureLayerHydroEdge.FeatureClass
            apLayerHydroEdge.Fields.UpdateFieldsIndex(CType(sourceFeatureClassHydroEdge, ITable))
            Dim apFieldHydroEdge_HYDROCODE As PRIREFEN.ApFramework.ApField = apLayerHydroEdge.Fields.GetApFieldByTagName("HYDROCODE")

            ' Hydrojunction
            selSet = CType(sourceFeatureLayerHydroJunction, IFeatureSelection).SelectionSet
            selsetCount = selSet.Count
            selSet.Search(Nothing, False, junctionCursor)
            upstreamFeature = junctionCursor.NextFeature

            ' HydroEdge
            selSet2 = CType(sourceFeatureLayerHydroEdge, IFeatureSelection).SelectionSet
            selsetCount2 = selSet2.Count
            selSet2.Search(Nothing, False, cursor2)
            downstreamFeature = cursor2.NextFeature


            ' The Selection attribute names the layer whose selected feature the new HEP point
            ' belongs to. A map with nothing selected fails first, and the named layer must then
            ' hold exactly one selected feature. Values other than HydroJunction and HydroEdge
            ' pass without setting assocFeature.
            Dim whereLoc As String = sbTypeNode.Attributes.GetNamedItem("Selection").Value
            If StrComp(whereLoc, "None", CompareMethod.Text) <> 0 Then
                ' Check if any feature were selected when creating a hep point relating to a hydrojunction or a hydroedge
                If m_map.SelectionCount = 0 Then
                    msgReturn = "Please select a feature from " & whereLoc & " and try again!"
                    CreateHEPWk = 20003
                    Exit Function
                Else
                    If StrComp(whereLoc, "HydroJunction", CompareMethod.Text) = 0 Then
                        If selsetCount = 0 Then
                            msgReturn = "Please select a HydroJunction feature and try again!"
                            CreateHEPWk = 20003
                            Exit Function
                        ElseIf selsetCount > 1 Then
                            msgReturn = "Please select only one feature from " & whereLoc & " and try again!"
                            CreateHEPWk = 20003
                            Exit Function
                        End If

                        assocFeature = upstreamFeature


                    End If
                    If StrComp(whereLoc, "HydroEdge", CompareMethod.Text) = 0 Then
                        If selsetCount2 = 0 Then
                            msgReturn = "Please select a HydroEdge feature and try again!"
                            CreateHEPWk = 20003
                            Exit Function
                        ElseIf selsetCount2 > 1 Then
                            msgReturn = "Please select only one feature from " & whereLoc & " and try again!"
                            CreateHEPWk = 20003
                            Exit Function
                        End If

                        assocFeature = downstreamFeature

                    End If
                End If
            End If


            Dim hepFields As PRIREFEN.ApFramework.ApFields

            ' The counter advances before the dialog so that its parity marks the click. For
            ' example, a first click gives 1 (odd, upstream) and the next click gives 2 (even,
            ' downstream). Cancelling a first click returns it to 0.
            m_clickCount = m_clickCount + 1
            ' GENERAL types take their dialog fields from the GENERAL_POINTS definition and all
            ' other types from the configured HYDRAULIC_ELEMENT_POINT definition. The grid rows
            ' follow the order of these fields.
            If (ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text.StartsWith("GENERAL")) Then
                apLayerHEPConfig = apLayers2.GetApLayerByTagName("GENERAL_POINTS")
            Else
                apLayerHEPConfig = apLayers2.GetApLayerByTagName("HYDRAULIC_ELEMENT_POINT")
            End If
            hepFields = apLayerHEPConfig.Fields
            ' A cell value that is not numeric leaves myElevation at 0, and that value is passed
            ' to the form.
            Dim sElev As String = RasterHelper.GetCellValue(m_point, rasterLayer, sExactMatch)
            If IsNumeric(sElev) Then myElevation = CType(sElev, Double)

            ' The m_ settings below are assigned through the class name, so they are shared by
            ' every frmEditAttributes instance, including the subelement form shown later. Each
            ' dialog must have them set just before it opens.
            frmEdit = New frmEditAttributes
            ' Set the current apFields for the edit attribute form
            frmEditAttributes.m_apFields = hepFields

            ' Set the title of the edit attribute form
            frmEdit.Text = "Hydraulic Element Point" & " - " & ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text

            ' Pass a reference of the ArcMap's current map object to the edit attributes form
            frmEditAttributes.m_map = Me.m_map

            ' The second click replaces any earlier ToPoint. The first click starts a new cycle
            ' with a new subelement form and a new point table holding only FromPoint.
            If m_clickCount Mod 2 = 0 Then

                ' Clicked twice upstream &  downstream point

                ' Build the Upstream & Downstream points geometry
                m_isUpstream = False
                If (m_pointsHash.Contains("ToPoint")) Then
                    m_pointsHash.Remove("ToPoint")
                End If
                m_pointsHash.Add("ToPoint", m_point)

                frmEditAttributes.m_subelementIndexCount = frmEditAttributes.m_subelementIndexCount
            Else
                ' Clicked once upstream point

                m_isUpstream = True

                ' Create a form object that will contain the attribute informations
                ' of the subelement table.
                m_subElemEditAttributesForm = New frmEditAttributes

                ' Re-instantiate the Points Hash table object
                m_pointsHash = New Hashtable

                ' Add the clicked point to the hash table m_pointsHash
                m_pointsHash.Add("FromPoint", m_point)
            End If

            ' Every type other than PIPE and BARREL is always treated as upstream, although the
            ' click counter still alternates for them.
            If (StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "PIPE", CompareMethod.Text) <> 0 And StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "BARREL", CompareMethod.Text) <> 0) Then
                m_isUpstream = True
            End If
            ' Add the m_isUpstream flag to inform the form  whether this is an upstream or
            ' downstream feature.  It is important to do this for Pipe and Barrel features
            'since repeated features might result when just editing one of the Pipe/Barrel
            ' hep feature.  This might occur during any first click at the HEP layer.
            frmEditAttributes.m_upstream = m_isUpstream

            ' Pass the current apLayer to determine which hep layer are we currently working on
            frmEditAttributes.m_hepApLayer = apLayerHEPPoint

            ' Pass the point elevation to the edit attributes form so that the value could be
            ' updated with the Elevation value
            frmEditAttributes.m_elevation = myElevation

            ' Pass the selectedFeature to the edit attributes form's m_selectedFeature property
            ' This is needed for the search cursor if we are trying to edit a subelement table
            ' associated with a HEP Point layer
            frmEditAttributes.m_selectedFeature = assocFeature

            ' Pass the current feature class object "HEP_Point" as well
            frmEditAttributes.m_objectClass = sourceFeatureClassSubElementPoint

            ' The dialog is published in the shared ApConfigLANVANEX slot. After ShowDialog, a
            ' Nothing in that slot is treated as cancellation.
            ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES = frmEdit

            ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES.ShowDialog()

            ' On cancel, a cancelled first click gives back its count so that the next click is
            ' again a first click. Every point recorded in this cycle is deleted with an "OID IN
            ' (...)" filter inside a GP edit session.
            If ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES Is Nothing Then
                ' Decrement the clicks by once, so that we do not skip an upstream point on the next
                ' click wait and loop 
                If m_isUpstream = True Then
                    m_clickCount = m_clickCount - 1
                End If

                'Delete HEP point here and exit if not continuing to run
                If m_deleteStringHEPPoint <> "" Then
                    gpUtils2.SetupEditSession(sourceFeatureClassSubElementPoint)
                    m_deleteStringHEPPoint = m_deleteStringHEPPoint & ")"
                    Dim qFilter As IQueryFilter = New QueryFilter
                    qFilter.WhereClause = sourceFeatureClassSubElementPoint.OIDFieldName & " IN " & m_deleteStringHEPPoint
                    CType(sourceFeatureClassSubElementPoint, ITable).DeleteSearchedRows(qFilter)
                    m_deleteStringHEPPoint = ""
                    gpUtils2.CleanupEditSession(False)
                End If

                Exit Function
            End If

            m_mousecursor.SetCursor(2)

            ' The UID generator is created only once, on the first accepted dialog, and reused for
            ' later subelement rows.
            If m_uidMgr Is Nothing Then
                m_uidMgr = CreateObject("ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen")
            End If
            ApConfigWork.apProgMgr.CreateUniqueIdTables(ds.Workspace, 0, 1, "LAYERKEY", "HYDROID", "LAYERNAME", "")

            Try
                ' The point is snapped and projected into the feature class's spatial reference
                ' when that reference is set. It is stored once before its attributes are filled
                ' so that its OID can be added to the delete list.
                ApConfig.startEditor(sourceWorkspace, sourceFeatureClassSubElementPoint)
                m_snapEnv.SnapPoint(m_point)
                pointFeature = sourceFeatureClassSubElementPoint.CreateFeature
                If Not pointFeature.Shape.SpatialReference Is Nothing Then m_point.Project(pointFeature.Shape.SpatialReference)
                pointFeature.Shape = m_point
                pointFeature.Store()
                ' Starts or extends the open IN list. For example, "" with OID 7 gives "(7", and a
                ' later OID 9 gives "(7,9".
                If m_deleteStringHEPPoint = "" Then
                    m_deleteStringHEPPoint = "(" & pointFeature.OID
                Else
                    m_deleteStringHEPPoint = m_deleteStringHEPPoint & "," & pointFeature.OID
                End If

                Dim fieldSubType As String = sbtypeClass.SubtypeFieldName

                ' cValue is the dialog grid row index. It advances for every configured field,
                ' including fields missing from the class or not editable, so row n stays paired
                ' with the nth field of hepFields.
                For Each fieldDef In hepFields.Values
                    idx = sourceFeatureClassSubElementPoint.FindField(fieldDef.Name)
                    codedValDom = Nothing
                    If idx <> -1 Then
                        If sourceFeatureClassSubElementPoint.Fields.Field(CInt(idx)).Editable = True Then

                            Dim focusMapValue As Object

                            ' Grab any values coming from the edit attribute table
                            focusMapValue = ApConfigLANVANEX.FRM_HEP_EDITATTRIBUTES.dgrdFeatures.Rows(CInt(cValue)).Cells(1).Value

                            ' DBNull cells and the literal text "Null" leave the field unchanged.
                            ' Other values are converted from their displayed text to stored
                            ' codes.
                            If Not IsDBNull(focusMapValue) Then
                                If focusMapValue <> "Null" Then
                                    Dim lenFlag As Integer = -1
                                    ' A value for the subtype field is converted to its code and
                                    ' also replaces sbtypeCode, so that fields processed later
                                    ' look up the subtype domain of the chosen subtype. An unknown
                                    ' subtype (-1) falls back to the default subtype code.
                                    If StrComp(fieldDef.Name, fieldSubType, CompareMethod.Text) = 0 Then
                                        sbtypeCode = ApHydro.GDBHelper.ReturnSubTypeCode(sbtypeClass, CStr(focusMapValue), sExactMatch)
                                        If sbtypeCode = -1 Then
                                            'set focusmapvalue to the default subtype
                                            focusMapValue = sbtypeClass.DefaultSubtypeCode
                                        Else
                                            focusMapValue = sbtypeCode
                                        End If
                                    Else
                                        ' Domain precedence is the field's own domain, then the
                                        ' subtype's domain for the field, then, for
                                        ' POINT_TYPE_DESC only, the domain found earlier. Without
                                        ' any domain a string value is trimmed and cut to the
                                        ' field length. With a domain the description is
                                        ' translated to its code.
                                        codedValDom = sourceFeatureClassSubElementPoint.Fields.Field(CInt(idx)).Domain
                                        If (codedValDom Is Nothing) Then codedValDom = sbtypeClass.Domain(sbtypeCode, fieldDef.Name)
                                        If (codedValDom Is Nothing) AndAlso (fieldDef.Name = apFieldPointTypeDesc.Name) Then
                                            codedValDom = subtypeDomain
                                            If (codedValDom Is Nothing) AndAlso (sourceFeatureClassSubElementPoint.Fields.Field(CInt(idx)).Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString) Then
                                                lenFlag = sourceFeatureClassSubElementPoint.Fields.Field(CInt(idx)).Length
                                                focusMapValue = Left(Trim(CStr(focusMapValue)), lenFlag)
                                            End If
                                        End If
                                        If Not codedValDom Is Nothing Then focusMapValue = ApHydro.GDBHelper.ReturnCodedValueDomainCode(codedValDom, CStr(focusMapValue), sExactMatch)
                                    End If

                                    pointFeature.Value(idx) = focusMapValue

                                End If

                            End If
                        End If
                    End If
                    cValue = cValue + 1
                Next

                ' Store the Sub Element feature
                pointFeature.Store()
                ApConfig.stopEditor(sourceWorkspace)

            Catch editErr As Exception
                ApConfig.stopEditor(sourceWorkspace, False)
                gpUtils2.CleanupEditSession(True)
                msgReturn = editErr.ToString
                CreateHEPWk = 20003
                Exit Function
            End Try

            ' The stored point is handed to the shared form state as the downstream feature on
            ' even clicks and as the upstream feature on odd clicks.
            If m_clickCount Mod 2 = 0 Then
                frmEditAttributes.m_dsFeature = pointFeature
            Else
                frmEditAttributes.m_usFeature = pointFeature
            End If

            ' WEIR resets the counter after every point, so each WEIR click also runs the
            ' second-click steps below and starts a new cycle on the following click.
            If StrComp(ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text, "WEIR", CompareMethod.Text) = 0 Then
                m_clickCount = 0
            End If

            'Also create the HEP line if specified in the config file.
            If m_clickCount Mod 2 = 0 Then
                If StrComp(sbTypeNode.Attributes.GetNamedItem("HEPLine").Value, "None", CompareMethod.Text) <> 0 Then
                    ApConfig.startEditor(sourceWorkspace)
                    Dim lineFromPoint As PolylineClass
                    lineFromPoint = New PolylineClass
                    lineFromPoint.FromPoint = CType(m_pointsHash("FromPoint"), IPoint)
                    lineFromPoint.ToPoint = CType(m_pointsHash("ToPoint"), IPoint)
                    hepLineFeature = sourceFeatureClassHEPLine.CreateFeature
                    hepLineFeature.Shape = lineFromPoint
                    'need to set hydrocode to upstream hydrocode
                    If Not downstreamFeature Is Nothing Then
                        idx = hepLineFeature.Fields.FindField(apFieldHydroEdge_HYDROCODE.Name)
                        If idx > -1 Then
                            If Not apFieldHydroEdge_HYDROCODE Is Nothing Then
                                If apFieldHydroEdge_HYDROCODE.index > -1 Then
                                    Dim hydrocode As Object = downstreamFeature.Value(apFieldHydroEdge_HYDROCODE.index)
                                    hepLineFeature.Value(idx) = hydrocode
                                End If
                            End If
                        End If
                    ElseIf Not upstreamFeature Is Nothing Then
                        idx = hepLineFeature.Fields.FindField(apFieldHydroEdge_HYDROCODE.Name)
                        If idx > -1 Then
                            If Not apFieldHydroJunction_HYDROCODE Is Nothing Then
                                If apFieldHydroJunction_HYDROCODE.index > -1 Then
                                    Dim hydrocode As Object = upstreamFeature.Value(apFieldHydroJunction_HYDROCODE.index)
                                    hepLineFeature.Value(idx) = hydrocode
                                End If
                            End If
                        End If
                    End If
                    hepLineFeature.Store()
                    ' The line's OID is recorded so that a cancelled subelement dialog can delete
                    ' it along with the cycle's points.
                    If m_deleteStringHEPLine = "" Then
                        m_deleteStringHEPLine = "(" & hepLineFeature.OID
                    Else
                        m_deleteStringHEPLine = m_deleteStringHEPLine & "," & hepLineFeature.OID
                    End If
                    ApConfig.stopEditor(sourceWorkspace)
                    frmEditAttributes.m_hepLineFeature = hepLineFeature

                End If

                'Create SubElement

                If Not repeaterTableHEPPoint Is Nothing Then
                    gpUtils2.SetupEditSession(repeaterTableHEPPoint)

                    Dim repeaterRow As IRow
                    repeaterRow = repeaterTableHEPPoint.CreateRow

                    ' Get a unique HydroID of subelement from the APUniqueID Manager
                    Dim hydroIDArray() As Double
                    If Not m_uidMgr Is Nothing Then
                        m_uidMgr.GetUniqueIDs(ds.Name, sourceFeatureClassSubElementPoint, 1, hydroIDArray, "HYDROID")
                        idx = repeaterTableHEPPoint.FindField("HYDROID")
                        If idx <> -1 Then
                            repeaterRow.Value(CInt(idx)) = hydroIDArray(0)
                            repeaterRow.Store()
                        End If
                    End If

                    gpUtils2.CleanupEditSession(False)


                    ' Set the current apFields for the edit attribute form
                    hepFields = apLayerSubElemTbl.Fields
                    frmEditAttributes.m_apFields = hepFields

                    ' Pass a reference of the ArcMap's current map object to the edit attributes form
                    frmEditAttributes.m_map = Me.m_map

                    frmEditAttributes.m_hepApLayer = apLayerHEPPoint


                    ' Set the title of the edit attribute form
                    m_subElemEditAttributesForm.Text = "SubElement Table" & " - " & ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Text

                    ' Pass the current feature class object "Sub_Elem_Table" 
                    frmEditAttributes.m_objectClass = repeaterTableHEPPoint

                    Dim apHydroID As PRIREFEN.ApFramework.ApField
                    apHydroID = hepFields.GetApFieldByTagName("HYDROID")
                    idx = repeaterTableHEPPoint.FindField(apHydroID.Name)
                    If (idx <> -1) Then
                        ' The HydroID just stored is read back and later written as SUBELEMENTID
                        ' on the HEP line and on the matching HEP points.
                        pHydroID = repeaterRow.Value(CInt(idx))
                        If Not IsDBNull(pHydroID) Then
                            frmEditAttributes.m_hydroID = CType(pHydroID, Long)
                        End If

                    End If

                    ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES = m_subElemEditAttributesForm

                    ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES.ShowDialog()

                    ' A cancelled subelement dialog deletes the new row, every HEP line and every
                    ' HEP point recorded in this cycle, then clears both delete lists.
                    If ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES Is Nothing Then ' The form was cancelled
                        If Not repeaterRow Is Nothing Then repeaterRow.Delete()

                        If m_deleteStringHEPLine <> "" Then
                            m_deleteStringHEPLine = m_deleteStringHEPLine + ")"
                            Dim qFilter As IQueryFilter = New QueryFilter
                            qFilter.WhereClause = sourceFeatureClassHEPLine.OIDFieldName & " IN " & m_deleteStringHEPLine
                            Dim hepLineTable As ITable = sourceFeatureClassHEPLine
                            gpUtils2.SetupEditSession(sourceFeatureClassHEPLine)
                            hepLineTable.DeleteSearchedRows(qFilter)
                            gpUtils2.CleanupEditSession(False)
                        End If
                        If m_deleteStringHEPPoint <> "" Then
                            m_deleteStringHEPPoint = m_deleteStringHEPPoint & ")"
                            Dim qFilter As IQueryFilter = New QueryFilter
                            qFilter.WhereClause = sourceFeatureClassSubElementPoint.OIDFieldName & " IN " & m_deleteStringHEPPoint

                            Dim hepPointTable As ITable = sourceFeatureClassSubElementPoint
                            gpUtils2.SetupEditSession(sourceFeatureClassSubElementPoint)
                            hepPointTable.DeleteSearchedRows(qFilter)
                            gpUtils2.CleanupEditSession(False)
                        End If
                        m_deleteStringHEPPoint = ""
                        m_deleteStringHEPLine = ""

                        Exit Function
                    End If

                    gpUtils2.SetupEditSession(repeaterTableHEPPoint)

                    Dim idx2 As Long
                    ' Same grid pairing as for the point: cValue restarts at 0 and advances once
                    ' per configured field. Here the domain comes from the table field, or else
                    ' from the field definition's DomainName in the point's workspace.
                    Dim enums As System.Collections.Generic.Dictionary(Of String, ApField).ValueCollection.Enumerator = hepFields.Values.GetEnumerator
                    cValue = 0
                    While (enums.MoveNext())

                        fieldDef = enums.Current
                        idx = repeaterTableHEPPoint.FindField(fieldDef.Name)
                        codedValDom = Nothing
                        If idx <> -1 Then
                            If repeaterTableHEPPoint.Fields.Field(CInt(idx)).Editable = True Then

                                Dim focusMapValue As Object

                                ' Grab any values coming from the edit attribute table
                                focusMapValue = ApConfigLANVANEX.FRM_SUBELEM_EDITATTRIBUTES.dgrdFeatures.Rows(CInt(cValue)).Cells(1).Value

                                If Not IsDBNull(focusMapValue) Then
                                    codedValDom = repeaterTableHEPPoint.Fields.Field(CInt(idx)).Domain
                                    If Not codedValDom Is Nothing Then
                                        focusMapValue = ApHydro.GDBHelper.ReturnCodedValueDomainCode(codedValDom, CStr(focusMapValue), sExactMatch)
                                    Else
                                        If fieldDef.DomainName <> "" Then
                                            workspaceDomains = CType(sourceWorkspace, IWorkspaceDomains)
                                            codedValDom = CType(workspaceDomains.DomainByName(fieldDef.DomainName), ICodedValueDomain)
                                            If Not codedValDom Is Nothing Then focusMapValue = ApHydro.GDBHelper.ReturnCodedValueDomainCode(codedValDom, CStr(focusMapValue), sExactMatch)
                                        End If
                                    End If
                                    If focusMapValue <> "Null" Then
                                        repeaterRow.Value(CInt(idx)) = focusMapValue
                                    End If
                                End If
                            End If
                        End If
                        cValue = cValue + 1
                    End While

                    ' Store the SubElement feature

                    repeaterRow.Store()
                    gpUtils2.CleanupEditSession(False)

                    ' Set the SubElement ID to the Hep Line 

                    gpUtils2.SetupEditSession(sourceFeatureClassHEPLine)
                    ' The line gets the subelement HydroID in its SUBELEMENTID field, located on
                    ' the line's class.
                    If Not hepLineFeature Is Nothing Then
                        idx2 = hepLineFeature.Class.FindField("SUBELEMENTID")
                        If idx2 <> -1 Then
                            hepLineFeature.Value(CInt(idx2)) = pHydroID
                            hepLineFeature.Store()
                        End If
                    End If

                    gpUtils2.CleanupEditSession(False)

                    ' Clearing both lists commits the cycle's features, so a later cancel can no
                    ' longer delete them.
                    m_deleteStringHEPLine = ""
                    m_deleteStringHEPPoint = ""

                    ' The HYDROCODE and index count read back from the saved subelement row
                    ' identify which HEP points belong to it.
                    idx2 = repeaterTableHEPPoint.FindField(apFieldHydrocode.Name)
                    Dim postHEPHydrocode As Object = repeaterRow.Value(CInt(idx2))
                    idx2 = repeaterTableHEPPoint.FindField(apFieldSubElementIndexCount.Name)
                    Dim postHEPIndexCount As Object = repeaterRow.Value(CInt(idx2))

                    gpUtils2.SetupEditSession(sourceFeatureClassSubElementPoint)

                    If Not IsDBNull(postHEPHydrocode) Or Not IsDBNull(postHEPIndexCount) Then

                        ' Set the SubElement ID on the matching HEP points
                        Dim qFilter As IQueryFilter = New QueryFilter
                        ' Single quotes in the hydrocode are doubled before quoting. For example,
                        ' hydrocode A'1 with count 2 gives "<hydrocode field> = 'A''1' AND <index
                        ' count field> = 2", using the configured field names.
                        qFilter.WhereClause = apFieldHydrocode.Name & " = '" & Replace(postHEPHydrocode & "", "'", "''") & "'" & " AND " & _
                            apFieldSubElementIndexCount.Name & " = " & postHEPIndexCount

                        cursor3 = sourceFeatureClassSubElementPoint.Search(qFilter, False)
                        Dim hepFeature As IFeature = cursor3.NextFeature
                        ' Every matching point gets the subelement HydroID. The cursor is released
                        ' here and set to Nothing so that Finally does not release it again.
                        While Not hepFeature Is Nothing
                            hepFeature.Value(apFieldSubElementID.index) = pHydroID
                            hepFeature.Store()
                            hepFeature = cursor3.NextFeature
                        End While
                        If Not cursor3 Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor3)
                            cursor3 = Nothing
                        End If

                    End If

                    gpUtils2.CleanupEditSession(False)


                End If

                ' The subelement form is disposed after every second click; the next odd click
                ' creates a new one.
                If Not m_subElemEditAttributesForm Is Nothing Then
                    m_subElemEditAttributesForm.Dispose()
                    m_subElemEditAttributesForm = Nothing
                End If

            End If

        Catch ex As Exception
            ' Any unexpected error closes the editor with False, cleans up the GP edit session
            ' with True and returns 20003 with the full exception text.
            ApConfig.stopEditor(sourceWorkspace, False)
            gpUtils2.CleanupEditSession(True)
            msgReturn = ex.ToString
            CreateHEPWk = 20003
            Exit Function
        Finally
            ' Runs on every exit, including cancellations. It refreshes the view, releases the COM
            ' objects held locally and disposes the point dialog.
            If Not m_activeview Is Nothing Then m_activeview.Refresh()
            If Not junctionCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(junctionCursor)
                junctionCursor = Nothing
            End If
            If Not cursor3 Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor3)
                cursor3 = Nothing
            End If
            If Not cursor2 Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursor2)
                cursor2 = Nothing
            End If

            If Not domainSchemaWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(domainSchemaWorkspace)
                domainSchemaWorkspace = Nothing
            End If

            If Not sourceWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(sourceWorkspace)
                sourceWorkspace = Nothing
            End If

            If Not codedValDom Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(codedValDom)
                codedValDom = Nothing
            End If

            If Not workspaceDomains Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(workspaceDomains)
                workspaceDomains = Nothing
            End If

            If Not workspaceDomains1 Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(workspaceDomains1)
                workspaceDomains1 = Nothing
            End If

            If Not frmEdit Is Nothing Then
                frmEdit.Dispose()
                frmEdit = Nothing
            End If

            ' enable selection layer
            If selsetCount = 1 Then
                ApConfig.ReAssignSelectionSet(Me.m_map, sourceFeatureLayerHydroJunction, selSet)
                m_activeview.Refresh()
            End If

            If selsetCount2 = 1 Then
                ApConfig.ReAssignSelectionSet(Me.m_map, sourceFeatureLayerHydroEdge, selSet2)
                m_activeview.Refresh()
            End If

        End Try
    End Function


    ''' <summary>
    ''' Dropping the cached layer set makes the next first click resolve the layers again through
    ''' CreateHEPWp.
    ''' </summary>
    Public Overrides Function Deactivate() As Boolean
        m_apLayers = Nothing

        Return MyBase.Deactivate()
    End Function


End Class
