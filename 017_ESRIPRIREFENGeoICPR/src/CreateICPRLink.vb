' ArcMap tool that draws ICPR links between ICPR node points from pairs of left clicks. The first
' click of a pair finds an existing node under the cursor and remembers it. The second click finds
' the end node, or creates a new node at the clicked spot, then stores a polyline link with a new
' HYDROID, a name prefix read from ArcHydroTools.xml and a TYPE code from the link field's coded
' value domain. OnCreate must run before OnClick, and OnClick before any OnMouseDown, because they
' fill the application, document, map and view fields. m_clickCount parity and
' m_icprNodeFeatureFrom carry state between clicks. The ICPRNode and ICPRLink layers are resolved
' once through CreateICPRLinksWp and then reused.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' Exposed to COM with the GUIDs below so ArcMap can create it as a command; BaseTool provides the
''' caption, bitmap and cursor plumbing that the constructor fills in.
''' </summary>
<ComClass(CreateICPRLink.ClassId, CreateICPRLink.InterfaceId, CreateICPRLink.EventsId)> _
Public Class CreateICPRLink
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseTool

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class and its COM interfaces.
    ' If you change them, existing clients will no longer be able to access the class.
    Public Const ClassId As String = "61db6c37-4139-4fd1-9cb3-35c3385aed6d"
    Public Const InterfaceId As String = "3d88ddd9-6103-4fda-abff-a0ca807590e4"
    Public Const EventsId As String = "f23554f5-bbb0-49de-ab62-b2eb3d532507"
#End Region

#Region "Private members"
    ''' <summary>
    ''' Set only in OnCreate and only when the hook is an ArcMap application; otherwise it stays
    ''' Nothing and later handlers end in their Catch blocks.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_mousecursor As IMouseCursor
    Private m_utilsGen As ApUtilsGen = New ApUtilsGen
    Private m_activeview As IActiveView
    Private m_pointFrom As IPoint
    Private m_pointTo As IPoint
    ''' <summary>
    ''' Resolved node and link layer set, built lazily on the first click that finds the layers not
    ''' OK, and reused for later clicks.
    ''' </summary>
    Private m_apLayers As ApLayers
    Private m_helpTopic As String
    ''' <summary>
    ''' Odd values mean the next step looks for the start node, even values mean it builds the link;
    ''' failed steps step it back so the same click is repeated.
    ''' </summary>
    Private m_clickCount As Long
    ''' <summary>
    ''' Start node found on an odd click and read on the following even click for its shape and
    ''' TYPE; it is replaced on each new odd click.
    ''' </summary>
    Private m_icprNodeFeatureFrom As IFeature
    Private m_icprNodeFeatureTo As IFeature
#End Region

    '''<summary>Required method for ArcGIS Component Category registration -
    '''Do not modify the contents of this method with the code editor.</summary>
#Region "Component Category Registration"

    ''' <summary>
    ''' Runs during COM registration and puts the class in the ArcMap commands category so it can be
    ''' added to a toolbar.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        '''<summary>Required method for ArcGIS Component Category registration -
        ''' Do not modify the contents of this method with the code editor.</summary>
        ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        '''<summary>Required method for ArcGIS Component Category unregistration -
        ''' Do not modify the contents of this method with the code editor.</summary>
        ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' Fills the BaseTool display fields and loads the button bitmap from a resource embedded in
    ''' this assembly; if loading fails a warning is shown, but the object is still created.
    ''' </summary>
    Public Sub New()
        'constructor
        Try
            MyBase.m_caption = "Create ICPR Links"
            MyBase.m_category = "GeoICPR" 'localizable text 
            MyBase.m_message = "Create ICPR Links"
            MyBase.m_toolTip = "Create ICPR Links"
            MyBase.m_name = "CreateICPRLinks"

            'Load resources
            MyBase.m_bitmap = New System.Drawing.Bitmap(Me.GetType.Assembly.GetManifestResourceStream("ESRI.PRIREFEN.GeoICPR.ICPRLink.bmp"))
            MyBase.m_cursor = System.Windows.Forms.Cursors.Cross

        Catch ex As Exception
            MsgBox("ApTool construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' ArcMap calls this once with the application as the hook; only an IMxApplication hook is
    ''' accepted.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = hook
                m_doc = m_app.Document
            End If
        Catch ex As Exception
            MsgBox("ApTool creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
    ''' <summary>
    ''' Runs each time the tool is activated, so the document, focus map and view are read again and
    ''' follow any change of focus map made since the last activation.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            ''refresh document elements
            m_doc = m_app.Document
            ''Instanciate map from document
            m_map = m_doc.FocusMap
            ''New instanciation of mouse cursor
            m_mousecursor = New MouseCursorClass
            m_activeview = m_map

            ' The help file and topic set here are later passed to the layer prompt in
            ' CreateICPRLinksWp, so that call relies on OnClick having run.
            MyBase.m_helpFile = ApConfig.helpFileName
            m_helpTopic = MyBase.m_caption
            m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
        Catch ex As Exception
            ApConfigBasic.ShowMsg(MyBase.m_caption & " activation failure:" & vbCrLf & Me.GetType().ToString & vbCrLf & ex.ToString, MsgBoxStyle.OkOnly, "", False, -1)
        End Try
    End Sub
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property Tooltip() As String
        Get
            Return "Click on two ICPR Nodes to create ICPR Links"
        End Get
    End Property
    Public Overrides ReadOnly Property Message() As String
        Get
            Return "Click on two ICPR Nodes to create ICPR Links"
        End Get
    End Property
    ''' <summary>
    ''' Only the left button (Button = 1) is handled; other buttons do nothing.
    ''' </summary>
    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Try
            Dim displayTrans As IDisplayTransformation
            Dim success As Boolean = False
            Dim msg As String
            Dim msgReturn As String
            If (Button = 1) Then   ''left button

                ' On the first click m_apLayers is still Nothing, so this check fails and
                ' CreateICPRLinksWp builds the layer set, after which the check is repeated.
                success = ApConfig.allLayersOk(m_apLayers, msg)
                If (Not success) Then
                    CreateICPRLinksWp(1)
                    ' CreateICPRLinksWp leaves m_apLayers as Nothing when the framework is missing
                    ' or layer resolution ends quietly, so the click is dropped without a message.
                    If (m_apLayers Is Nothing) Then
                        success = False
                        Exit Sub
                    End If
                    success = ApConfig.allLayersOk(m_apLayers, msg)
                End If
                If (Not success) Then
                    MsgBox(msg)
                    Exit Sub
                End If

                ' The count rises only after the layers pass the check, so clicks rejected above
                ' do not upset the parity.
                m_clickCount = m_clickCount + 1

                ' The focus screen's display transformation turns pixel X and Y into map
                ' coordinates, which the node search needs.
                displayTrans = CType(m_app, IMxApplication).Display.FocusScreen.DisplayTransformation
                ' Example: counts 1, 3, 5 fill m_pointFrom and counts 2, 4, 6 fill m_pointTo, so
                ' each even click closes the pair opened by the click before it.
                If (m_clickCount Mod 2 = 0) Then
                    m_pointTo = displayTrans.ToMapPoint(X, Y)
                Else
                    m_pointFrom = displayTrans.ToMapPoint(X, Y)
                End If

                ' On success the function reaches its end without setting a result, so it returns
                ' Nothing, and VB string comparison treats Nothing as equal to "", so no box
                ' appears.
                If (CreateICPRLinksWk(m_apLayers, MyBase.m_caption, msgReturn) <> "") Then
                    MsgBox(msgReturn, vbInformation, MyBase.m_caption)
                End If
            End If


        Catch ex As Exception
            ' Exceptions whose message is exactly the text 20000 are not shown; all other messages
            ' are displayed.
            If (StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0) Then
                MsgBox(ex.Message, vbInformation, MyBase.m_caption)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Defines the two layers the tool needs (ICPRNode points and ICPRLink polylines, with their
    ''' expected fields) and asks the framework to match them to map layers, passing the form
    ''' settings in a dCollection. It leaves the result in m_apLayers, or leaves m_apLayers as
    ''' Nothing.
    ''' </summary>
    Private Function CreateICPRLinksWp(ByVal silent As Integer) As Long

        Try

            ' Without the framework's program manager none of the calls below can run, so the
            ' method stops after the message.
            If (ApConfigWork.apProgMgr Is Nothing) Then
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Exit Try
            End If

            ' A fresh set replaces any earlier one, so each call starts from the definitions
            ' below.
            m_apLayers = New ApLayers

            Dim msg As String
            ' ICPR definition Theme, always always create if not exists
            Dim icprNodeLayer As ApLayer = m_apLayers.Create("ICPRNode", True, ApLayer.ApLayerType.ApLayerTypeICPR, ApLayer.ApLayerCreation.ApLayerCreationCreateNew, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            ' Each field is declared as not required, so a layer lacking one is still accepted
            ' here; code that later reads such a field's index depends on it being present.
            With icprNodeLayer.Fields
                Dim thisApField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistNotRequired, esriFieldType.esriFieldTypeInteger)
                .Add(thisApField, thisApField.TagName)
                thisApField = .Create("NAME", ApField.ApFieldMustExist.ApFieldMustExistNotRequired, esriFieldType.esriFieldTypeString)
                .Add(thisApField, thisApField.TagName)
                thisApField = .Create("TYPE", ApField.ApFieldMustExist.ApFieldMustExistNotRequired, esriFieldType.esriFieldTypeString)
                .Add(thisApField, thisApField.TagName)
                thisApField = .Create("ISINCLUDED", ApField.ApFieldMustExist.ApFieldMustExistNotRequired, esriFieldType.esriFieldTypeInteger)
                .Add(thisApField, thisApField.TagName)
            End With
            ' Each layer is keyed by its TagName, the key CreateICPRLinksWk uses to look it up.
            m_apLayers.Add(icprNodeLayer, icprNodeLayer.TagName)

            ' ICPR definition Theme, always always create if not exists
            icprNodeLayer = m_apLayers.Create("ICPRLink", True, ApLayer.ApLayerType.ApLayerTypeICPR, ApLayer.ApLayerCreation.ApLayerCreationCreateNew, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            With icprNodeLayer.Fields
                Dim thisApField As ApField = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistNotRequired, esriFieldType.esriFieldTypeInteger)
                .Add(thisApField, thisApField.TagName)
                thisApField = .Create("NAME", ApField.ApFieldMustExist.ApFieldMustExistNotRequired, esriFieldType.esriFieldTypeString)
                .Add(thisApField, thisApField.TagName)
                thisApField = .Create("TYPE", ApField.ApFieldMustExist.ApFieldMustExistNotRequired, esriFieldType.esriFieldTypeString)
                .Add(thisApField, thisApField.TagName)
            End With
            m_apLayers.Add(icprNodeLayer, icprNodeLayer.TagName)

            ' then get apLayers dictonary
            Dim dCol As New dCollection
            ' Each value is stored under a key string taken from the framework's resources, and
            ' the framework reads these settings back by those keys.
            dCol.Add(MyBase.m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.key_PromptFormCaption))    'form caption
            dCol.Add(ApConfig.AppPath() & ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.key_PromptFormHelpFile)) 'help file and path
            dCol.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.key_PromptFormHelpTopic))     'help topic in help file
            dCol.Add(0, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.key_PromptFormSilentMode)) 'flag to indicate if form is modal or not
            dCol.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.key_PromptFormCurrentMapName)) 'current map name
            dCol.Add(ApConfig.ConfigNodeName("ArcHydroTools.xml"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.key_PromptFormConfigNodeName)) 'App ConfigNode

            ' The returned collection replaces the input: item 0 holds the resolved layers and
            ' item 1 holds an ApError when resolution did not produce layers.
            dCol = ApConfigWork.apProgMgr.GetApLayersByCollection(m_apLayers, dCol)

            ''Error handling
            If (dCol Is Nothing) Then
                msg = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(msg)
            Else
                m_apLayers = dCol.GetValue(0)
                If (m_apLayers Is Nothing) Then
                    Dim apError As ApError = dCol.GetValue(1)
                    If (Not apError Is Nothing) Then
                        m_apLayers = Nothing
                        msg = "Problem with input themes.  Operation cancelled!"
                        ' An error whose message is the text 20000 ends the call quietly with
                        ' m_apLayers set to Nothing; any other error is raised and shown by the
                        ' Catch below.
                        If (apError.Message <> CStr(20000)) Then
                            msg = apError.ToString & " " & msg
                            Throw New ApplicationException(msg)
                        Else
                            Exit Try
                        End If


                    Else
                        Exit Try
                    End If
                Else
                    ' A layer set with no entries is treated as a failure and reported.
                    If (m_apLayers.Count = 0) Then
                        msg = "Problem with input layers,Operation cancelled!"
                        Throw New ApplicationException(msg)
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbInformation, "CreateICPRLinksWp")
        End Try

    End Function


    ''' <summary>
    ''' Called once per accepted left click. When m_clickCount is odd it finds and keeps the start
    ''' node. When it is even it finds or creates the end node and stores the link. On a missing
    ''' node it returns a message and rolls back the click count. On an exception it returns the
    ''' text 20003, puts the exception text in msgReturn and cancels the edit session.
    ''' </summary>
    Public Function CreateICPRLinksWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As String
        Dim featureCursor As IFeatureCursor = Nothing
        Dim featureCount As Long
        Dim gpUtilities As IGPUtilities2 = Nothing
        Dim outField As String
        Dim myUniqueIdGenerator As ApUIDGen
        Dim NewHydroIDs() As Double  ' new IDs

        Try

            gpUtilities = New GPUtilitiesClass

            ' get ICPRNode object for ICPR links
            Dim icprNodeLayer As ApLayer = apLayers.GetApLayerByTagName("ICPRNode")
            Dim icprNodeFc As IFeatureClass = CType(icprNodeLayer.pLayer, IFeatureLayer).FeatureClass
            ' Maps the field tag names to their positions in the actual feature class; every
            ' .index read below depends on this step.
            icprNodeLayer.Fields.UpdateFieldsIndex(icprNodeFc)
            Dim icprHydroIdFld As ApField = icprNodeLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim icprTypeFld As ApField = icprNodeLayer.Fields.GetApFieldByTagName("TYPE")
            Dim icprNameFld As ApField = icprNodeLayer.Fields.GetApFieldByTagName("NAME")
            Dim icprIsIncludedFld As ApField = icprNodeLayer.Fields.GetApFieldByTagName("ISINCLUDED")

            ' get ICPRLink object for ICPR links
            Dim icprLinkLayer As ApLayer = apLayers.GetApLayerByTagName("ICPRLink")
            Dim icprLinkFc As IFeatureClass = CType(icprLinkLayer.pLayer, IFeatureLayer).FeatureClass
            icprLinkLayer.Fields.UpdateFieldsIndex(icprLinkFc)
            Dim icprLinkIdFld As ApField = icprLinkLayer.Fields.GetApFieldByTagName("HYDROID")
            Dim icprLinkNameFld As ApField = icprLinkLayer.Fields.GetApFieldByTagName("NAME")
            Dim icprLinkTypeFld As ApField = icprLinkLayer.Fields.GetApFieldByTagName("TYPE")

            Dim spatFilter As ISpatialFilter
            Dim topoOp As ITopologicalOperator
            Dim searchGeom As IGeometry

            ' The link type is the text currently shown in the link list form's combo box. It
            ' picks the config entry, the special handling for RATINGCURVE and BREACH, and the
            ' TYPE domain code.
            Dim selectedICPRLink As String = ApConfigGeoICPR.FRM_ICPRLINKLIST.cboICPRLink.Text
            Dim icprNodeTypeFrom As String
            Dim icprNodeTypeTo As String

            ' The coded value domain on the link TYPE field is used at the end to turn the
            ' selected description into the stored code.
            Dim icprLinkTypeDomain As ICodedValueDomain = CType(icprLinkFc.Fields.Field(icprLinkTypeFld.index).Domain, ICodedValueDomain)

            Dim icprLinkTypeCode As String
            Dim linkPoints As IPointCollection
            Dim icprNodeTypeDomain As ICodedValueDomain

            'Create the spatial filters
            Dim searchTolerance As Double = m_doc.SearchTolerance

            ' Even count: the second click of a pair, where the start node is already stored in
            ' m_icprNodeFeatureFrom.
            If (m_clickCount Mod 2 = 0) Then
                Dim linkFeature As IFeature
                Dim lhidUpdate As Object
                Dim icprLinkFeature As IFeature
                Dim dataset As IDataset
                Dim icprLinkListValue As String = "B"
                Dim nodeCount As Integer
                Dim nodeList As System.Xml.XmlNode
                Dim xmlNode As System.Xml.XmlNode
                Dim ArchydroTools As ApProgworkMgr = ApConfigWork.apProgMgr

                ' The config file is loaded again on each second click, so edits to
                ' ArcHydroTools.xml take effect without restarting.
                ArchydroTools.LoadXml(ApConfig.AppPath() & "ArcHydroTools.xml")

                ' if the selected link is RATINGCURVE get from or to from the config file
                nodeList = ArchydroTools.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ICPR", "ICPRLinksManual", "", "")
                ' Looks for the ICPRLinksManual child whose Name attribute equals the selected
                ' link type and takes its Type attribute as the name prefix; with no match the
                ' prefix stays "B".
                For nodeCount = 0 To nodeList.ChildNodes.Count - 1
                    xmlNode = nodeList.ChildNodes.Item(nodeCount)
                    If (StrComp(xmlNode.Attributes.GetNamedItem("Name").Value, selectedICPRLink) = 0) Then
                        icprLinkListValue = xmlNode.Attributes.GetNamedItem("Type").Value
                        Exit For
                    End If
                Next

                ' create myUniqueIdGenerator sequence table for processing units, assign it to cadGeneratorUnq if not exists 
                dataset = icprNodeFc
                ' Builds the unique ID tables in the node feature class's workspace; the generator
                ' below draws HYDROIDs from them.
                ArchydroTools.CreateUniqueIdTables(dataset.Workspace, CStr(0), CStr(1), "LAYERKEY", "HYDROID", "LAYERNAME", "")
                'Create the sequence if it does not exists
                If (myUniqueIdGenerator Is Nothing) Then
                    myUniqueIdGenerator = CreateObject("ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen")
                End If

                linkPoints = New PolylineClass
                spatFilter = New SpatialFilterClass

                ' The clicked IPoint is used as an ITopologicalOperator so it can be buffered into
                ' a circle with the document's search tolerance as its radius; a click near a
                ' node, not only exactly on it, then finds that node.
                topoOp = m_pointTo

                searchGeom = topoOp.Buffer(searchTolerance)
                spatFilter.Geometry = searchGeom
                spatFilter.GeometryField = "SHAPE"
                spatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                ' Only the first feature from the cursor is used, so when several nodes fall
                ' inside the circle the cursor order decides which one becomes the end node.
                featureCursor = GDBHelper.SpatialQuery(icprNodeFc, searchGeom, esriSpatialRelEnum.esriSpatialRelIntersects, featureCount, msgReturn)
                m_icprNodeFeatureTo = featureCursor.NextFeature
                If (Not featureCursor Is Nothing) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(featureCursor)
                    featureCursor = Nothing
                End If

                ' RATINGCURVE and BREACH links must end on an existing node; for other types a
                ' missing end node is created at the click below.
                If (selectedICPRLink = "RATINGCURVE" Or selectedICPRLink = "BREACH") Then
                    ' for these two links both end nodes are crossection
                    If (m_icprNodeFeatureTo Is Nothing) Then
                        msgReturn = "No ICPR Node found at the clicked location." & vbCrLf & "Click on an ICPR Node and try again!"
                        ' Rolling the count back to odd means the next click is again treated as
                        ' the second end, and the stored start node is kept.
                        m_clickCount -= 1
                        CreateICPRLinksWk = msgReturn
                        Exit Function
                    End If
                    ' ShapeCopy gives the link its own copies of the node points, so the link
                    ' geometry does not share the stored node shapes.
                    linkPoints.AddPoint(CType(m_icprNodeFeatureFrom.ShapeCopy, IPoint))
                    linkPoints.AddPoint(CType(m_icprNodeFeatureTo.ShapeCopy, IPoint))

                ElseIf (Not m_icprNodeFeatureTo Is Nothing) Then
                    ' An existing node was hit, so the link simply joins the two node points.
                    linkPoints.AddPoint(CType(m_icprNodeFeatureFrom.ShapeCopy, IPoint))
                    linkPoints.AddPoint(CType(m_icprNodeFeatureTo.ShapeCopy, IPoint))
                Else
                    ' No node was hit, so the link ends at the raw click point and a new node is
                    ' created there to close it.
                    linkPoints.AddPoint(CType(m_icprNodeFeatureFrom.ShapeCopy, IPoint))
                    linkPoints.AddPoint(m_pointTo)

                    'create a new ICPR node at the clicked location
                    If Not myUniqueIdGenerator Is Nothing Then myUniqueIdGenerator.GetUniqueIDs(dataset.Name, icprNodeFc, 1, NewHydroIDs, "HYDROID", "", "")
                    ' The new node is written inside its own edit session, which is closed with
                    ' False after Store.
                    gpUtilities.SetupEditSession(icprNodeFc)
                    linkFeature = icprNodeFc.CreateFeature
                    linkFeature.Shape = m_pointTo
                    linkFeature.Value(icprHydroIdFld.index) = NewHydroIDs(0)
                    linkFeature.Value(icprIsIncludedFld.index) = 1
                    ' The new node takes its TYPE value from the start node and gets ISINCLUDED =
                    ' 1.
                    linkFeature.Value(icprTypeFld.index) = m_icprNodeFeatureFrom.Value(icprTypeFld.index)
                    icprNodeTypeDomain = CType(icprNodeFc.Fields.Field(icprTypeFld.index).Domain, ICodedValueDomain)
                    If Not icprNodeTypeDomain Is Nothing Then
                        icprNodeTypeFrom = CStr(m_icprNodeFeatureFrom.Value(icprTypeFld.index))
                        ' The stored TYPE code is turned into its domain description, which is
                        ' then matched against the Name attributes under ICPRNodes in the config.
                        icprNodeTypeTo = GDBHelper.ReturnCodedValueDomainName(icprNodeTypeDomain, icprNodeTypeFrom, outField)
                        Dim icprNodeListNode As System.Xml.XmlNode = ArchydroTools.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "ICPR", "ICPRNodes", "", "")
                        Dim icprNodeXml As System.Xml.XmlNode
                        Dim icprNodeListValue As String = ""
                        For nodeCount = 0 To icprNodeListNode.ChildNodes.Count - 1
                            icprNodeXml = icprNodeListNode.ChildNodes.Item(nodeCount)
                            If (StrComp(icprNodeXml.Attributes.GetNamedItem("Name").Value, icprNodeTypeTo) = 0) Then
                                icprNodeListValue = icprNodeXml.Attributes.GetNamedItem("Type").Value
                                Exit For
                            End If
                        Next
                        ' The matched Type attribute becomes a name prefix before the new ID; for
                        ' example prefix P and ID 12 give P12. With no match, NAME is left unset.
                        If (Not icprNodeListValue = "") Then
                            linkFeature.Value(icprNameFld.index) = icprNodeListValue + CStr(NewHydroIDs(0))
                        End If
                    End If
                    linkFeature.Store()
                    gpUtilities.CleanupEditSession(False)
                End If

                ' The array is cleared so the link gets its own new ID; it is requested with the
                ' same node-class arguments used for the new node's ID.
                NewHydroIDs = Nothing
                If Not myUniqueIdGenerator Is Nothing Then myUniqueIdGenerator.GetUniqueIDs(dataset.Name, icprNodeFc, 1, NewHydroIDs, "HYDROID", "", "")
                'copy the current row to link layer
                gpUtilities.SetupEditSession(icprLinkFc)
                ' The link is stored once with its HYDROID, then NAME and TYPE are filled from
                ' that stored value and it is stored again before the session closes.
                icprLinkFeature = icprLinkFc.CreateFeature
                icprLinkFeature.Shape = linkPoints
                icprLinkFeature.Value(icprLinkIdFld.index) = NewHydroIDs(0)
                icprLinkFeature.Store()
                '  update the icprlink Name
                lhidUpdate = icprLinkFeature.Value(icprLinkIdFld.index)
                If Not lhidUpdate Is Nothing Then
                    icprLinkFeature.Value(icprLinkNameFld.index) = icprLinkListValue & lhidUpdate
                End If
                ' Converts the selected link description into the domain code that is stored in
                ' the TYPE field.
                icprLinkTypeCode = GDBHelper.ReturnCodedValueDomainCode(icprLinkTypeDomain, selectedICPRLink, outField)
                icprLinkFeature.Value(icprLinkTypeFld.index) = icprLinkTypeCode
                icprLinkFeature.Store()
                gpUtilities.CleanupEditSession(False)
                NewHydroIDs = Nothing

            Else
                ' Odd count: the first click of a pair only looks up the start node; nothing is
                ' written to the geodatabase.
                spatFilter = New SpatialFilterClass

                topoOp = m_pointFrom

                searchGeom = topoOp.Buffer(searchTolerance)
                spatFilter.Geometry = searchGeom
                spatFilter.GeometryField = "SHAPE"
                spatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                featureCursor = GDBHelper.SpatialQuery(icprNodeFc, searchGeom, esriSpatialRelEnum.esriSpatialRelIntersects, featureCount, msgReturn)
                m_icprNodeFeatureFrom = featureCursor.NextFeature
                If (m_icprNodeFeatureFrom Is Nothing) Then
                    msgReturn = "No ICPR Node found at the clicked location." & vbCrLf & "Click on an ICPR Node and try again!"
                    ' Stepping the count back to even means the next click is again treated as a
                    ' first click.
                    m_clickCount -= 1
                    CreateICPRLinksWk = msgReturn
                    Exit Function

                End If

                ' The cursor, buffer and operator COM objects are released right away instead of
                ' waiting for garbage collection.
                If (Not featureCursor Is Nothing) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(featureCursor)
                    featureCursor = Nothing
                End If
                If (Not searchGeom Is Nothing) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(searchGeom)
                    searchGeom = Nothing
                End If
                If (Not topoOp Is Nothing) Then
                    Runtime.InteropServices.Marshal.ReleaseComObject(topoOp)
                    topoOp = Nothing
                End If
            End If

        Catch ex As Exception
            ' An error on a first click rolls the count back so that click is repeated. After an
            ' error on a second click the count stays even, so the next click starts a new pair.
            If (m_clickCount Mod 2 <> 0) Then
                m_clickCount -= 1
            End If
            ' Passes True here, while the success paths pass False, so the failing call's edit
            ' session is closed differently from a completed one.
            gpUtilities.CleanupEditSession(True)
            msgReturn = ex.ToString
            ' The text 20003 is a non-empty result, so OnMouseDown shows msgReturn, which now
            ' holds the exception text.
            CreateICPRLinksWk = CStr(20003)
        Finally
            ' The view is refreshed after every call, failures included, so any node or link just
            ' stored is drawn.
            m_activeview.Refresh()
            If Not featureCursor Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If
        End Try

    End Function
End Class
