' Adds an ArcMap command that ties hydraulic-structure junction points into a drainage network
' built from polygons, boundaries and a flow-direction grid. OnCreate captures the hosting
' application and help settings, and OnClick checks the Spatial Analyst license, re-reads the
' focus map and then runs ConnectHydroJunctionsWp. That method declares the layers and fields the
' operation needs, lets the framework's program manager match them to map layers, reads a
' junction-type-to-connection-method table from the XML configuration and hands everything to
' ArcHydroOp.ConnectHydroJunctions. ConnectHydroJunctionsWk does comparable work in place: for
' each manually placed, unconnected junction whose type maps to BridgeType, it writes a DrainConn
' row and builds HydroEdge and BoundaryDrainageLine links to the two drainage areas recorded for
' the boundary under the junction. Both paths depend on m_app, m_map and m_mouseCursor, which are
' only set once OnCreate and OnClick have run.
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' Registers the command as a COM class under the three GUID constants below, which is how the
''' hosting application finds and creates it; changing any of them makes it a different COM class.
''' </summary>
<ComClass(ConnectHydroJunctions.ClassId, ConnectHydroJunctions.InterfaceId, ConnectHydroJunctions.EventsId)> _
Public Class ConnectHydroJunctions
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "BB4812CB-329E-465E-9B27-B5A309F9F810"
    Public Const InterfaceId As String = "0CC79CE2-77E6-41C4-97E0-5902400DD756"
    Public Const EventsId As String = "0399BA36-FE8F-4558-AAB7-CFF57D95D271"
#End Region

    ''' <summary>
    ''' Host application, taken from the hook in OnCreate; stays Nothing when the hook is not an
    ''' ArcMap application, and every later use of it then throws.
    ''' </summary>
    Private m_app As IApplication
    ''' <summary>
    ''' Map document, set in OnCreate and read again on every click so a document swapped since
    ''' creation is still picked up.
    ''' </summary>
    Private m_doc As IMxDocument
    ''' <summary>
    ''' Focus map at the time of the last click; its name is passed to the layer lookup so layers
    ''' are matched in that map.
    ''' </summary>
    Private m_map As IMap
    Private m_activeView As IActiveView
    ''' <summary>
    ''' Created fresh on each click; ConnectHydroJunctionsWk uses it, so that function needs OnClick
    ''' to have run first.
    ''' </summary>
    Private m_mouseCursor As IMouseCursor
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    ''' <summary>
    ''' Helper used by ConnectHydroJunctionsWk to move a computed point onto the centre of a
    ''' flow-direction grid cell.
    ''' </summary>
    Private m_utilsGen As New ApUtilsGen
    ''' <summary>
    ''' Starts as the caption and is turned into the final help topic by
    ''' ApConfigBasic.ConstructHelpTopic in OnCreate; it is then sent to the layer-selection dialog.
    ''' </summary>
    Dim m_helpTopic As String

    ''' <summary>
    ''' Fills in the captions, tooltip, name and help identifiers that the base command shows in the
    ''' user interface; any error is reported in a message box instead of being thrown out of the
    ''' constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Connect HydroJunctions"
            m_category = "AHConnectivity"
            m_message = "Connect HydroJunctions"
            m_toolTip = "Connect HydroJunctions"
            m_name = "SnapHydroJunctions"

            ' Keeps the plain caption here; OnCreate converts it into the help-topic form once the
            ' host is known.
            m_helpTopic = m_caption
            m_helpID = 202

        Catch ex As Exception
            MsgBox("ConnectHydroJunctions construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the hook only when it is an ArcMap application, then reads the document and the help
    ''' file name from the configuration class. With any other hook the fields stay Nothing, and a
    ''' later OnClick fails at m_app.Document and reports an activation failure.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)
                m_helpFile = ApConfigLANVANEX.helpFileName
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ConnectHydroJunctions creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole command: stops with an information box when the Spatial Analyst license check
    ''' returns text, otherwise refreshes the document, map and view references and calls the
    ''' workflow in non-silent mode.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim strMsg As String
        Try
            ' The license check reports through strMsg; empty text means the extension is
            ' available, and any other text is shown and ends the command.
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(strMsg)
            If strMsg <> "" Then
                MsgBox(strMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            ' The document and map are read here on each click instead of being cached from
            ' OnCreate, so the command always works on the map in focus when it is clicked.
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeView = CType(m_map, IActiveView)
            m_mouseCursor = New MouseCursor
            ' Passing 0 makes the workflow show its result message at the end.
            Call ConnectHydroJunctionsWp(0)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ConnectHydroJunctions activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' The command is enabled in every state; missing framework, license or layers are found only
    ''' when it is clicked.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Declares the required inputs, resolves them through the framework, loads the
    ''' connection-method table and runs the connection operation. A silent value of 0 shows the
    ''' result text, and any other value suppresses it. Every failure is shown as a message box, so
    ''' nothing is thrown back to OnClick.
    ''' </summary>
    Private Sub ConnectHydroJunctionsWp(ByVal silent As Integer)
        Dim strMsg As String
        Dim i As Integer
        Try

            'Check whether ApFramework is loaded
            If ApConfigWork.apProgMgr Is Nothing Then
                ' Without the framework's program manager there is nothing to resolve layers or
                ' read the XML configuration with, so the command stops here.
                MsgBox("ApFramework is not loaded, load the framework and try again!")
                Return
            End If

            'Establish the apLayers to use in this function
            '----------------------------------------------
            Dim pApLayers As New ApLayers
            Dim pApLayer As ApLayer
            ' Each Create call describes one input by tag name, kind of data, geometry and feature
            ' type; the tag name is also the key used later to look the layer up.
            pApLayer = pApLayers.Create("FlowDirGrid", True, ApLayer.ApLayerType.apLtGridFile, ApLayer.ApLayerCreation.apLcDefault)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            ' Drainage areas are polygons that must carry HYDROID and JUNCTIONID, the link from an
            ' area to the junction at its outlet.
            pApLayer = pApLayers.Create("DrainageArea", True, ApLayer.ApLayerType.apLtFeature, ApLayer.ApLayerCreation.apLcDefault, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            pApLayers.Add(pApLayer, pApLayer.TagName)

            With pApLayer.Fields
                Dim pApField As ApField
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.apFRequired, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("JUNCTIONID", ApField.ApFieldMustExist.apFRequired, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
            End With

            ' Drainage boundaries are polylines identified only by HYDROID; their DrainConn rows
            ' name the areas on either side.
            pApLayer = pApLayers.Create("DrainageBoundary", True, ApLayer.ApLayerType.apLtFeature, ApLayer.ApLayerCreation.apLcDefault, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            With pApLayer.Fields
                Dim pApField As ApField
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.apFRequired, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
            End With

            ' Junction points must have HYDROID plus the two description fields;
            ' INCLUDECONNECT_DESC and CONNECTDONE are optional, and CONNECTDONE is the flag that
            ' marks a junction as already connected.
            pApLayer = pApLayers.Create("HydroJunction", True, ApLayer.ApLayerType.apLtFeature, ApLayer.ApLayerCreation.apLcDefault, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False)
            With pApLayer.Fields
                Dim pApField As ApField
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.apFRequired, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.apFRequired, esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
                pApField = .Create("JUNCTION_PLACEMENT_DESC", ApField.ApFieldMustExist.apFRequired, esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
                pApField = .Create("INCLUDECONNECT_DESC", ApField.ApFieldMustExist.apFOptional, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("CONNECTDONE", ApField.ApFieldMustExist.apFOptional, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' HydroEdge receives the new link lines; only HYDROID is required, and the attribute
            ' fields written on new edges are optional.
            pApLayer = pApLayers.Create("HydroEdge", True, ApLayer.ApLayerType.apLtFeature, ApLayer.ApLayerCreation.apLcDefault, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            With pApLayer.Fields
                Dim pApField As ApField
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.apFRequired, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.apFOptional, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("FLOWDIR", ApField.ApFieldMustExist.apFOptional, esriFieldType.esriFieldTypeSmallInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("EDGETYPE", ApField.ApFieldMustExist.apFOptional, esriFieldType.esriFieldTypeSmallInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("FTYPE", ApField.ApFieldMustExist.apFOptional, esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
                pApField = .Create("ENABLED", ApField.ApFieldMustExist.apFOptional, esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
                pApField = .Create("ISPREFERRED", ApField.ApFieldMustExist.apFOptional, esriFieldType.esriFieldTypeSmallInteger)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' BoundaryDrainageLine gets a copy of each link line, tagged with the drainage area
            ' (DRAINID) and the junction (LINKID).
            pApLayer = pApLayers.Create("BoundaryDrainageLine", True, ApLayer.ApLayerType.apLtFeature, ApLayer.ApLayerCreation.apLcDefault, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            With pApLayer.Fields
                Dim pApField As ApField
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.apFRequired, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("LINKID", ApField.ApFieldMustExist.apFRequired, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("FTYPE", ApField.ApFieldMustExist.apFOptional, esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)

            ' DrainConn is a table with no geometry; every field is optional, and FEATUREID points
            ' at the feature, with FEATUREID1 and FEATUREID2 at the two connected areas.
            pApLayer = pApLayers.Create("DrainConn", True, ApLayer.ApLayerType.apLtNonSpatialTable, ApLayer.ApLayerCreation.apLcDefault)
            With pApLayer.Fields
                Dim pApField As ApField
                pApField = .Create("FEATUREID", ApField.ApFieldMustExist.apFOptional, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("FEATUREID1", ApField.ApFieldMustExist.apFOptional, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("FEATUREID2", ApField.ApFieldMustExist.apFOptional, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
                pApField = .Create("CONNECTTYPE", ApField.ApFieldMustExist.apFOptional, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)

            'Get the apLayers from the layers in the tool of from ApProgMgr if there are none in the tool
            '--------------------------------------------------------------------------------------------
            Dim nvPairs As dCollection
            ' These name-value pairs configure the framework's layer-selection step: dialog title,
            ' help file and topic, the verify flag, the map to search and the configuration node
            ' to read.
            nvPairs = New dCollection
            nvPairs.Add(m_caption, ApConfigWork.K_Title)
            nvPairs.Add(ApConfig.AppPath & ApConfigLANVANEX.helpFileName, ApConfigWork.K_HelpFileName)
            nvPairs.Add(m_helpTopic, ApConfigWork.K_HelpTopic)
            nvPairs.Add(1, ApConfigWork.K_Verify)
            nvPairs.Add(m_map.Name, ApConfigWork.K_MapName)
            nvPairs.Add(ApConfig.ConfigNodeName(""), ApConfigWork.K_ConfigNodeName)
            ' The result collection holds the matched layers at index 0 and an error object at
            ' index 1; a Nothing at index 0 means matching did not succeed.
            Dim tmpColl As dCollection = ApConfigWork.apProgMgr.GetApLayersByCollection(pApLayers, nvPairs)
            Dim lApLayers As ApLayers = Nothing
            lApLayers = tmpColl.GetValue(0)
            ' When no layers came back and no error object is present, the method ends without any
            ' message.
            If lApLayers Is Nothing Then
                Dim lApError As ApError = Nothing
                lApError = tmpColl.GetValue(1)
                If Not lApError Is Nothing Then
                    strMsg = "Problem with input themes.  Operation cancelled!"
                    ' The error text is compared with the string "20000"; when it matches, the
                    ' method ends without showing a message, and every other error text is shown
                    ' with the cancellation notice.
                    If lApError.Message <> CStr(20000) Then
                        strMsg = lApError.ToString & " " & strMsg
                        ApConfigG.ShowMessage(strMsg, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                        Return
                    End If
                End If
            Else
                ' An empty layer set counts as a failure of its own, separate from the framework
                ' reporting an error.
                If lApLayers.Count = 0 Then
                    strMsg = "Problem with input layers,Operation cancelled!"
                    ApConfigG.ShowMessage(strMsg, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                    Return
                End If

                ' Maps each junction type name to its connection method, read from the
                ' JunctionTypes parameters of the ConnectJunctions function in the configuration.
                Dim htConnectionType As New Hashtable
                Dim xnList As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "ConnectJunctions", "JunctionTypes", "", "")
                ' Without this node no junction type could be matched, so the operation is
                ' cancelled rather than run with an empty table.
                If xnList Is Nothing Then
                    MsgBox("Could not find the ApFunction(ConnectJunctions)>JunctionTypes" & vbCrLf & "node in the XML.", MsgBoxStyle.OkOnly, m_caption)
                    Return
                End If
                Dim xnl1 As XmlNode
                ' Each child node supplies a Name and a ConnectionMethod attribute. Hashtable.Add
                ' throws on a repeated Name, and a missing attribute throws a null reference;
                ' either one ends the method through the Catch block below.
                For i = 0 To xnList.ChildNodes.Count - 1
                    xnl1 = xnList.ChildNodes.Item(i)
                    htConnectionType.Add(xnl1.Attributes.GetNamedItem("Name").Value, xnl1.Attributes.GetNamedItem("ConnectionMethod").Value)
                Next


                ' Geoprocessing message and cancel-tracker objects are created here only because
                ' the operation's signature takes them.
                Dim pMsg As IGPMessages
                pMsg = New GPMessages
                Dim pTrackCancel As ITrackCancel
                pTrackCancel = New CancelTracker
                Dim sMsg As String

                ' The connection work is done by the library operation, which returns its summary
                ' text in sMsg.
                Call ArcHydroOp.ConnectHydroJunctions(lApLayers, htConnectionType, ApConfigBasic.ProgDebugLevel, pTrackCancel, pMsg, sMsg)
                If silent = 0 Then
                    ' The summary is shown only in non-silent mode, when it is not empty and the
                    ' message object exists.
                    If sMsg <> "" AndAlso Not pMsg Is Nothing Then
                        MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                    End If
                End If

            End If
        Catch ex As Exception
            ' Any exception raised in the workflow, including bad configuration XML, is shown here
            ' with its message text.
            MsgBox(ex.Message, MsgBoxStyle.Information, "ConnectHydroJunctions")
        End Try
    End Sub

    ''' <summary>
    ''' Connects manually placed bridge-type junctions using already resolved layers and returns a
    ''' result or error text instead of throwing. For each qualifying junction it finds the boundary
    ''' under the point, that boundary's DrainConn row and the two drainage areas it names, then
    ''' draws one link line into each area and stores it as both a HydroEdge and a
    ''' BoundaryDrainageLine. The junction is then flagged in CONNECTDONE so a rerun skips it. The
    ''' title parameter is not read; the dialog caption comes from m_caption.
    ''' </summary>
    Public Function ConnectHydroJunctionsWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        Dim strMsg As String
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeatureCursorU As IFeatureCursor
        Dim pFeatureCursorJ As IFeatureCursor
        Dim pFeatureCursorD As IFeatureCursor
        Dim pFeatureCursorB As IFeatureCursor
        Dim pCursor As ICursor
        Dim pSelectionSet As ISelectionSet
        Dim lFeatureCount As Long
        Dim lQueryCount As Long
        Dim sSelectionType As String
        Dim bCount As Boolean
        Try
            Dim ipDataset As IGeoDataset
            Dim pFClassDrainageArea As IFeatureClass
            Dim apLayerDA As ApLayer
            Dim pFClassDrainageBoundary As IFeatureClass
            Dim apLayerDB As ApLayer
            Dim pFClassBoundaryDrainageLine As IFeatureClass
            Dim apLayerBDL As ApLayer
            Dim pFClassHydroJunction As IFeatureClass
            Dim apLayerHJ As ApLayer
            Dim pFClassHydroEdge As IFeatureClass
            Dim apLayerHE As ApLayer
            Dim pTableDrainConn As ITable
            Dim apLayerDC As ApLayer
            Dim pFeatureU As IFeature
            Dim pFeatureD As IFeature
            Dim pFeatureB As IFeature
            Dim pFeature As IFeature
            Dim pRow As IRow
            Dim i As Integer
            Dim iHydroJunctionCount As Long
            Dim pRasterAnalysisEnvironment As IRasterAnalysisEnvironment
            'Field in drainage area fc
            Dim apFieldDAHydroID As ApField
            Dim apFieldDAJunctionID As ApField
            'Field in drainage boundary
            Dim apFieldDBHydroID As ApField
            'Field in drain conn
            Dim apFieldDCFeatureID As ApField
            Dim apFieldDCFeatureID1 As ApField
            Dim apFieldDCFeatureID2 As ApField
            Dim apFieldDCConnectType As ApField
            'Field in HydroEdge
            Dim apFieldHEFlowDir As ApField
            Dim apFieldHEFType As ApField
            Dim apFieldHEEdgeType As ApField
            Dim apFieldHEEnabled As ApField
            Dim apFieldHEDrainID As ApField
            Dim apFieldHEIsPref As ApField
            'Field in HydroJunction
            Dim apFieldJunctionHydroID As ApField
            Dim apFieldJunctionHydraulicDesc As ApField
            Dim apFieldJunctionPlacementMethod As ApField
            Dim apFieldJunctionDone As ApField
            'Field in BoundaryDrainageline
            Dim apFieldBDLFType As ApField
            Dim apFieldBDLDrainID As ApField
            Dim apFieldBDLLinkID As ApField

            ' Holds each drainage area polygon in turn while its size is compared with one grid
            ' cell and, for one-cell areas, while its centroid is read.
            Dim pArea As IArea
            ' The link line for the current area; built either as a cost path over the grid or as
            ' a straight two-point line.
            Dim pPolyline2 As ICurve
            Dim sResMsg As String
            ' Counts DrainConn rows since the edit session was last restarted; compared with 5000
            ' at the end of each loop pass.
            Dim lCount As Long
            Dim htConnectionType As New Hashtable

            ' Loads the same junction-type table as the workflow above; here a missing node is
            ' reported through the returned text instead of a message box.
            Dim xnList As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "ConnectJunctions", "JunctionTypes", "", "")
            If xnList Is Nothing Then
                sResMsg = "Could not find the ApFunction(ConnectJunctions)>JunctionTypes" & vbCrLf & "node in the XML, Operation cancelled!"
                Return sResMsg
            End If
            Dim xnl1 As XmlNode
            ' Duplicate Name values or missing attributes throw here and are returned as exception
            ' text by the Catch block.
            For i = 0 To xnList.ChildNodes.Count - 1
                xnl1 = xnList.ChildNodes.Item(i)
                htConnectionType.Add(xnl1.Attributes.GetNamedItem("Name").Value, xnl1.Attributes.GetNamedItem("ConnectionMethod").Value)
            Next

            'Set different layers to apLayers and the geodataset of flow direction grid
            ipDataset = CType(apLayers.GetApLayerByTagName("FlowDirGrid").pLayer, IRasterLayer).Raster
            apLayerDA = apLayers.GetApLayerByTagName("DrainageArea")
            pFClassDrainageArea = CType(apLayerDA.pLayer, IFeatureLayer).FeatureClass
            ' Each UpdateFieldsIndex call resolves the declared fields against the actual class,
            ' so that the .index values read later point at the right columns.
            apLayerDA.Fields.UpdateFieldsIndex(pFClassDrainageArea)

            apLayerDB = apLayers.GetApLayerByTagName("DrainageBoundary")
            pFClassDrainageBoundary = CType(apLayerDB.pLayer, IFeatureLayer).FeatureClass
            apLayerDB.Fields.UpdateFieldsIndex(pFClassDrainageBoundary)

            apLayerBDL = apLayers.GetApLayerByTagName("BoundaryDrainageLine")
            pFClassBoundaryDrainageLine = CType(apLayerBDL.pLayer, IFeatureLayer).FeatureClass
            apLayerBDL.Fields.UpdateFieldsIndex(pFClassBoundaryDrainageLine)

            apLayerHJ = apLayers.GetApLayerByTagName("HydroJunction")
            Dim pFeatureLayerHJ As IFeatureLayer
            pFeatureLayerHJ = apLayerHJ.pLayer
            pFClassHydroJunction = pFeatureLayerHJ.FeatureClass
            apLayerHJ.Fields.UpdateFieldsIndex(pFClassHydroJunction)

            apLayerHE = apLayers.GetApLayerByTagName("HydroEdge")
            pFClassHydroEdge = CType(apLayerHE.pLayer, IFeatureLayer).FeatureClass
            apLayerHE.Fields.UpdateFieldsIndex(pFClassHydroEdge)

            apLayerDC = apLayers.GetApLayerByTagName("DrainConn")
            pTableDrainConn = apLayerDC.pTable
            apLayerDC.Fields.UpdateFieldsIndex(pTableDrainConn)

            ' All edits below run inside the edit session opened on the junction class; it is
            ' closed at the end and restarted every 5000 DrainConn rows.
            Dim pGpUtilities As IGPUtilities2 = New GPUtilities
            pGpUtilities.SetupEditSession(pFClassHydroJunction)

            ' Needs m_mouseCursor and m_app from OnClick and OnCreate; if they are Nothing, the
            ' exception text is returned.
            m_mouseCursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Connecting Hydro Junctions"
            ' An empty return means the selection step succeeded; bCount comes back True when the
            ' layer has no selection.
            sSelectionType = ApConfig.GetSelectionFeatureLayer(pFeatureLayerHJ, pFeatureCursor, lFeatureCount, pSelectionSet, bCount)
            If sSelectionType <> "" Then
                strMsg = "Could not get the selection set for " & apLayerHJ.Name & ",Operation cancelled!"
                Return strMsg
            End If

            If bCount Then
                ' With nothing selected the user is asked whether to process every feature, and
                ' choosing No returns an empty string with no edits made.
                If MsgBox("There are no selected features in the layer " & apLayerHJ.Name & "." & vbCrLf & "Do you want to process all the features?", MsgBoxStyle.YesNo, m_caption) = MsgBoxResult.No Then
                    Return ""
                End If
            End If

            ' Field handles are looked up by tag name once, before the loop, so each feature
            ' access inside the loop is a plain index read.
            apFieldJunctionHydraulicDesc = apLayerHJ.Fields.GetApFieldByTagName("HYDRAULIC_TYPE_DESC")
            apFieldJunctionPlacementMethod = apLayerHJ.Fields.GetApFieldByTagName("JUNCTION_PLACEMENT_DESC")
            apFieldJunctionHydroID = apLayerHJ.Fields.GetApFieldByTagName("HYDROID")
            apFieldJunctionDone = apLayerHJ.Fields.GetApFieldByTagName("CONNECTDONE")
            apFieldHEFlowDir = apLayerHE.Fields.GetApFieldByTagName("FLOWDIR")
            apFieldHEFType = apLayerHE.Fields.GetApFieldByTagName("FTYPE")
            apFieldHEEdgeType = apLayerHE.Fields.GetApFieldByTagName("EDGETYPE")
            apFieldHEEnabled = apLayerHE.Fields.GetApFieldByTagName("ENABLED")
            apFieldHEDrainID = apLayerHE.Fields.GetApFieldByTagName("DRAINID")
            apFieldHEIsPref = apLayerHE.Fields.GetApFieldByTagName("ISPREFERRED")
            apFieldDBHydroID = apLayerDB.Fields.GetApFieldByTagName("HYDROID")
            apFieldDAHydroID = apLayerDA.Fields.GetApFieldByTagName("HYDROID")
            apFieldDAJunctionID = apLayerDA.Fields.GetApFieldByTagName("JUNCTIONID")
            apFieldBDLFType = apLayerBDL.Fields.GetApFieldByTagName("FTYPE")
            apFieldBDLDrainID = apLayerBDL.Fields.GetApFieldByTagName("DRAINID")
            apFieldBDLLinkID = apLayerBDL.Fields.GetApFieldByTagName("LINKID")
            apFieldDCFeatureID = apLayerDC.Fields.GetApFieldByTagName("FEATUREID")
            apFieldDCFeatureID1 = apLayerDC.Fields.GetApFieldByTagName("FEATUREID1")
            apFieldDCFeatureID2 = apLayerDC.Fields.GetApFieldByTagName("FEATUREID2")
            apFieldDCConnectType = apLayerDC.Fields.GetApFieldByTagName("CONNECTTYPE")


            Dim iQueryFilter As IQueryFilter = New QueryFilterClass
            ' Only junctions whose placement description is exactly 'MAN' are visited; the filter
            ' is applied to the selection set obtained above.
            iQueryFilter.WhereClause = apFieldJunctionPlacementMethod.Name & " = 'MAN'"
            pSelectionSet.Search(iQueryFilter, False, pFeatureCursor)
            pFeature = pFeatureCursor.NextFeature


            Dim pRasterHelper As New ApHydro.RasterHelper
            ' The analysis environment starts from the flow-direction raster and is later narrowed
            ' to each drainage area's extent before its cost path is computed.
            pRasterAnalysisEnvironment = ApHydro.RasterHelper.SetNewDefaultEnvironment(ipDataset, sResMsg, Nothing)
            Dim sinkrastercellsize As Double = ApHydro.RasterHelper.GetMeanCellSize(CType(ipDataset, IRaster), sResMsg)
            ' One cell's area, used to spot drainage areas that are a single cell. Example: a mean
            ' cell size of 30 gives 900.
            Dim cellArea As Double = sinkrastercellsize ^ 2
            Do Until pFeature Is Nothing
                ' The junction's HydroID; it becomes FEATUREID of the new DrainConn row and LINKID
                ' of each new boundary drainage line.
                Dim jID As Object = pFeature.Value(apFieldJunctionHydroID.index)
                Dim doneFlagValue As Object = pFeature.Value(apFieldJunctionDone.index)
                Dim doneFlag As Boolean
                ' doneFlag True means the junction still needs work: a null or zero CONNECTDONE is
                ' processed, and any other value is skipped.
                If IsDBNull(doneFlagValue) Then
                    doneFlag = True
                ElseIf (doneFlagValue = 0) Then
                    doneFlag = True
                Else
                    doneFlag = False
                End If
                'Only work on those junction with non-null hydroID
                If Not (IsDBNull(jID)) And doneFlag = True Then
                    m_app.StatusBar.Message(0) = "Connecting HydroJunction with OBJECTID = " & pFeature.OID

                    'If HydraulicType is BridgeType then find out the downstream and upstream
                    'hydroedge and add drainconn for it
                    Dim junctionHtypeValue As Object = pFeature.Value(apFieldJunctionHydraulicDesc.index)
                    ' The junction's hydraulic type must be a key of the configured table and map
                    ' to BridgeType, compared ignoring case, so "bridgetype" in the XML also
                    ' matches. Types missing from the table are skipped.
                    If Not IsDBNull(junctionHtypeValue) AndAlso htConnectionType.Contains(CStr(junctionHtypeValue)) AndAlso String.Compare(CStr(htConnectionType(CStr(junctionHtypeValue))), "BridgeType", True) = 0 Then

                        'Find the drainage boundary that intersects the junction
                        Dim pGeometry As IGeometry = pFeature.ShapeCopy
                        ' Only the first intersecting boundary is used, even when the point
                        ' touches several.
                        pFeatureCursorB = ApConfig.SpatialQuery(pFClassDrainageBoundary, pGeometry, esriSpatialRelEnum.esriSpatialRelIntersects, lQueryCount)

                        pFeatureB = pFeatureCursorB.NextFeature
                        If Not pFeatureB Is Nothing Then
                            Dim dbHydroID As Object = pFeatureB.Value(apFieldDBHydroID.index)
                            If Not IsDBNull(dbHydroID) Then
                                'Find the drainconn row of the drainage boundary
                                iQueryFilter = New QueryFilterClass
                                ' The boundary HydroID is written straight into the where clause,
                                ' so it is treated as a number.
                                iQueryFilter.WhereClause = apFieldDCFeatureID.Name & " = " & dbHydroID
                                pCursor = pTableDrainConn.Search(iQueryFilter, False)
                                ' Only the first DrainConn row for the boundary is read; it holds
                                ' the two areas the boundary separates.
                                pRow = pCursor.NextRow
                                If Not pRow Is Nothing Then
                                    Dim dAFeatureID1 As Object = pRow.Value(apFieldDCFeatureID1.index)
                                    Dim dAFeatureID2 As Object = pRow.Value(apFieldDCFeatureID2.index)
                                    ' A new DrainConn row is written only when both area IDs are
                                    ' present; the edge building below still runs when they are
                                    ' not.
                                    If Not IsDBNull(dAFeatureID1) And Not IsDBNull(dAFeatureID2) Then
                                        'A row of drainconn to connect to the hydrojunction
                                        Dim pDrainConnRow As IRow = pTableDrainConn.CreateRow()
                                        ' The new row links the junction to the same two areas,
                                        ' with CONNECTTYPE set to Junction.
                                        pDrainConnRow.Value(apFieldDCFeatureID.index) = jID
                                        pDrainConnRow.Value(apFieldDCFeatureID1.index) = dAFeatureID1
                                        pDrainConnRow.Value(apFieldDCFeatureID2.index) = dAFeatureID2
                                        pDrainConnRow.Value(apFieldDCConnectType.index) = "Junction"
                                        pDrainConnRow.Store()
                                        ' iHydroJunctionCount is the count reported at the end,
                                        ' and it counts DrainConn rows, not the edges created.
                                        iHydroJunctionCount = iHydroJunctionCount + 1
                                        lCount = lCount + 1
                                    End If

                                    ' The DrainConn cursor is released before the area searches
                                    ' start, and set to Nothing so the release further down is not
                                    ' repeated.
                                    If Not pCursor Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                        pCursor = Nothing
                                    End If

                                    'a row of hydroedge to connect the hydrojunction to the downstream waterbody
                                    iQueryFilter = New QueryFilterClass
                                    ' FEATUREID1 is handled as the downstream area; the matching
                                    ' block for FEATUREID2 further down handles the upstream one.
                                    iQueryFilter.WhereClause = apFieldDAHydroID.Name & " = " & dAFeatureID1
                                    pFeatureCursorD = pFClassDrainageArea.Search(iQueryFilter, False)
                                    pFeatureD = pFeatureCursorD.NextFeature
                                    If Not pFeatureD Is Nothing Then
                                        'pFeatureD is the downstream polygon
                                        pArea = pFeatureD.ShapeCopy
                                        ' Areas whose area, rounded to whole units, equals one
                                        ' cell's area get a straight line to their centroid
                                        ' instead of a cost path. Example: with 30-unit cells, an
                                        ' area of 900.4 rounds to 900, the same as the cell area,
                                        ' so the straight line is used.
                                        If Math.Round(pArea.Area, 0) <> Math.Round(cellArea, 0) Then
                                            'Set raster analysis environment based on pFeatureD.extent
                                            pRasterAnalysisEnvironment.Reset()
                                            pRasterAnalysisEnvironment.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pFeatureD.Extent.Envelope)
                                            pRasterAnalysisEnvironment.SetAsNewDefaultEnvironment()

                                            Dim pPoint2 As IPoint = New ESRI.ArcGIS.Geometry.Point
                                            Dim pDist As Double
                                            Dim bRightSide As Boolean
                                            Dim ipAfter As Boolean
                                            Dim pDistAlong As Double
                                            ' The polygon is first shrunk by a tenth of a cell (3
                                            ' units for 30-unit cells), and the point on that
                                            ' shrunken outline nearest the junction is taken, so
                                            ' the start point lies inside the area.
                                            CType(CType(pFeatureD.ShapeCopy, ITopologicalOperator3).Buffer(-sinkrastercellsize / 10), ICurve).QueryPointAndDistance(esriSegmentExtension.esriNoExtension, CType(pFeature.ShapeCopy, ESRI.ArcGIS.Geometry.IPoint), ipAfter, pPoint2, pDist, pDistAlong, bRightSide)
                                            'Snap the point to the cell center
                                            pPoint2 = m_utilsGen.SnapToCellCenter(pPoint2, CType(ipDataset, IRaster))

                                            'Add output destination cell to MultiPoint object
                                            Dim gpPointColl2 As IPointCollection = New Multipoint
                                            gpPointColl2.AddPoint(pPoint2)
                                            'Calculate cost path from destination to any waterbody
                                            Dim gpRasterDistOp2 As IDistanceOp = New RasterDistanceOp
                                            ' The flow-direction grid is passed as both raster
                                            ' arguments, and only the first path geometry returned
                                            ' is used.
                                            pPolyline2 = gpRasterDistOp2.CostPathAsPolyline(gpPointColl2, ipDataset, ipDataset).Geometry(0)
                                        Else
                                            Dim pPolyLine As New PolylineClass
                                            CType(pPolyLine, IPointCollection).AddPoint(pFeature.ShapeCopy)
                                            CType(pPolyLine, IPointCollection).AddPoint(pArea.Centroid)
                                            pPolyline2 = pPolyLine
                                        End If
                                        ' Whatever path was built, its start is moved onto the
                                        ' junction itself so the link begins exactly at the point.
                                        pPolyline2.FromPoint = pFeature.ShapeCopy

                                        ' The area's JUNCTIONID names the junction at its outlet;
                                        ' when that junction is found, the line's end is moved
                                        ' onto it, and otherwise the path's own end stays.
                                        Dim dFeatureID As Object = pFeatureD.Value(apFieldDAJunctionID.index)
                                        If Not IsDBNull(dFeatureID) Then
                                            iQueryFilter = New QueryFilterClass
                                            iQueryFilter.WhereClause = apFieldJunctionHydroID.Name & " = " & dFeatureID
                                            pFeatureCursorJ = pFClassHydroJunction.Search(iQueryFilter, False)
                                            Dim pFeatureD1 As IFeature = pFeatureCursorJ.NextFeature
                                            If Not pFeatureD1 Is Nothing Then
                                                pPolyline2.ToPoint = pFeatureD1.ShapeCopy
                                            End If

                                            If Not pFeatureCursorJ Is Nothing Then
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorJ)
                                                pFeatureCursorJ = Nothing
                                            End If
                                        End If
                                        ' The edge takes the link geometry and the fixed
                                        ' structure-link attribute values; DRAINID records the
                                        ' downstream area.
                                        Dim pHydroEdge As IFeature = pFClassHydroEdge.CreateFeature
                                        pHydroEdge.Shape = pPolyline2
                                        pHydroEdge.Value(apFieldHEFlowDir.index) = 0
                                        pHydroEdge.Value(apFieldHEFType.index) = "Structure Link"
                                        pHydroEdge.Value(apFieldHEEdgeType.index) = 1
                                        pHydroEdge.Value(apFieldHEEnabled.index) = 0
                                        pHydroEdge.Value(apFieldHEDrainID.index) = dAFeatureID1
                                        pHydroEdge.Value(apFieldHEIsPref.index) = 1
                                        pHydroEdge.Store()

                                        'Also add a boundary drainage line
                                        Dim pBoundaryDrainageLine As IFeature = pFClassBoundaryDrainageLine.CreateFeature
                                        pBoundaryDrainageLine.Shape = pPolyline2
                                        pBoundaryDrainageLine.Value(apFieldBDLFType.index) = "Structure Link"
                                        pBoundaryDrainageLine.Value(apFieldBDLLinkID.index) = jID
                                        pBoundaryDrainageLine.Value(apFieldBDLDrainID.index) = dAFeatureID1
                                        pBoundaryDrainageLine.Store()


                                    End If

                                    If Not pFeatureCursorD Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorD)
                                        pFeatureCursorD = Nothing
                                    End If

                                    'a row of hydroedge to connect the hydrojunction to the upstream waterbody
                                    iQueryFilter = New QueryFilterClass
                                    ' Same steps as the downstream block, using FEATUREID2; only
                                    ' DRAINID of the new edge and line differs.
                                    iQueryFilter.WhereClause = apFieldDAHydroID.Name & " = " & dAFeatureID2
                                    pFeatureCursorD = pFClassDrainageArea.Search(iQueryFilter, False)
                                    pFeatureU = pFeatureCursorD.NextFeature
                                    If Not pFeatureU Is Nothing Then
                                        'pFeatureU is the upstream polygon
                                        pArea = pFeatureU.ShapeCopy
                                        ' The same one-cell test as above decides between a cost
                                        ' path and a straight line to the centroid.
                                        If Math.Round(pArea.Area, 0) <> Math.Round(cellArea, 0) Then
                                            'Set raster analysis environment based on pFeatureU.extent
                                            pRasterAnalysisEnvironment.Reset()
                                            pRasterAnalysisEnvironment.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pFeatureU.Extent.Envelope)
                                            pRasterAnalysisEnvironment.SetAsNewDefaultEnvironment()

                                            Dim pPoint2 As IPoint = New ESRI.ArcGIS.Geometry.Point
                                            Dim pDist As Double
                                            Dim bRightSide As Boolean
                                            Dim ipAfter As Boolean
                                            Dim pDistAlong As Double
                                            ' Shrinks the upstream polygon by a tenth of a cell
                                            ' and takes the nearest point to the junction on that
                                            ' outline, as for the downstream area.
                                            CType(CType(pFeatureU.ShapeCopy, ITopologicalOperator3).Buffer(-sinkrastercellsize / 10), ICurve).QueryPointAndDistance(esriSegmentExtension.esriNoExtension, CType(pFeature.ShapeCopy, ESRI.ArcGIS.Geometry.IPoint), ipAfter, pPoint2, pDist, pDistAlong, bRightSide)
                                            'Snap the point to the cell center
                                            pPoint2 = m_utilsGen.SnapToCellCenter(pPoint2, CType(ipDataset, IRaster))

                                            'Add output destination cell to MultiPoint object
                                            Dim gpPointColl2 As IPointCollection = New Multipoint
                                            gpPointColl2.AddPoint(pPoint2)
                                            'Calculate cost path from destination to any waterbody
                                            Dim gpRasterDistOp2 As IDistanceOp = New RasterDistanceOp
                                            pPolyline2 = gpRasterDistOp2.CostPathAsPolyline(gpPointColl2, ipDataset, ipDataset).Geometry(0)
                                        Else
                                            Dim pPolyLine As New PolylineClass
                                            CType(pPolyLine, IPointCollection).AddPoint(pFeature.ShapeCopy)
                                            CType(pPolyLine, IPointCollection).AddPoint(pArea.Centroid)
                                            pPolyline2 = pPolyLine
                                        End If
                                        pPolyline2.FromPoint = pFeature.ShapeCopy

                                        ' The upstream area's outlet junction, when present,
                                        ' becomes the end of the link line.
                                        Dim dFeatureID As Object = pFeatureU.Value(apFieldDAJunctionID.index)
                                        If Not IsDBNull(dFeatureID) Then
                                            iQueryFilter = New QueryFilterClass
                                            iQueryFilter.WhereClause = apFieldJunctionHydroID.Name & " = " & dFeatureID
                                            pFeatureCursorJ = pFClassHydroJunction.Search(iQueryFilter, False)
                                            Dim pFeatureD1 As IFeature = pFeatureCursorJ.NextFeature
                                            If Not pFeatureD1 Is Nothing Then
                                                pPolyline2.ToPoint = pFeatureD1.ShapeCopy
                                            End If

                                            If Not pFeatureCursorJ Is Nothing Then
                                                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorJ)
                                                pFeatureCursorJ = Nothing
                                            End If
                                        End If

                                        ' The upstream edge gets the same fixed attribute values
                                        ' as the downstream edge, with DRAINID set to the upstream
                                        ' area.
                                        Dim pHydroEdge As IFeature = pFClassHydroEdge.CreateFeature
                                        pHydroEdge.Shape = pPolyline2
                                        pHydroEdge.Value(apFieldHEFlowDir.index) = 0
                                        pHydroEdge.Value(apFieldHEFType.index) = "Structure Link"
                                        pHydroEdge.Value(apFieldHEEdgeType.index) = 1
                                        pHydroEdge.Value(apFieldHEEnabled.index) = 0
                                        pHydroEdge.Value(apFieldHEDrainID.index) = dAFeatureID2
                                        pHydroEdge.Value(apFieldHEIsPref.index) = 1
                                        pHydroEdge.Store()

                                        Dim pBoundaryDrainageLine As IFeature = pFClassBoundaryDrainageLine.CreateFeature
                                        pBoundaryDrainageLine.Shape = pPolyline2
                                        pBoundaryDrainageLine.Value(apFieldBDLFType.index) = "Structure Link"
                                        pBoundaryDrainageLine.Value(apFieldBDLLinkID.index) = jID
                                        pBoundaryDrainageLine.Value(apFieldBDLDrainID.index) = dAFeatureID2
                                        pBoundaryDrainageLine.Store()
                                    End If
                                    If Not pFeatureCursorD Is Nothing Then
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorD)
                                        pFeatureCursorD = Nothing
                                    End If
                                    ' The junction is marked as done once its DrainConn row was
                                    ' found, whether or not new features were written, so a later
                                    ' run skips it.
                                    pFeature.Value(apFieldJunctionDone.index) = 1
                                    pFeature.Store()
                                End If
                                ' This release only runs when the early release above was skipped,
                                ' because that one sets pCursor to Nothing.
                                If Not pCursor Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                                    pCursor = Nothing
                                End If
                            End If
                        End If
                        If Not pFeatureCursorB Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorB)
                            pFeatureCursorB = Nothing
                        End If
                    End If
                End If
                ' lCount rises by at most one per pass and is checked on every pass, so it reaches
                ' exactly 5000; the edit session is then closed and reopened and the counter
                ' cleared.
                If lCount = 5000 Then
                    pGpUtilities.CleanupEditSession(False)
                    pGpUtilities.SetupEditSession(pFClassHydroJunction)
                    lCount = 0
                End If
                pFeature = pFeatureCursor.NextFeature
            Loop
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            ' pFeatureCursorU is never assigned in this function; the check keeps this release
            ' harmless.
            If Not pFeatureCursorU Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorU)
                pFeatureCursorU = Nothing
            End If

            ' Ends the edit session on the normal path before the view is refreshed to draw the
            ' new features.
            pGpUtilities.CleanupEditSession(False)
            ApConfig.pDoc.ActiveView.Refresh()
            ' Reports how many DrainConn rows were created.
            strMsg = iHydroJunctionCount & " Bridge type HydroJunction(s) (Bridge, Culvert, Dam, Levee, Boundary Control Structure)" & vbCrLf & "connected to the deranged network!"
            Return strMsg
        Catch ex As Exception
            ' Exceptions are returned as full exception text, so callers have to tell success from
            ' failure by reading the string.
            strMsg = ex.ToString
            Return strMsg
        Finally
            ' Every cursor still held is released here whether the function returned normally or
            ' failed, because COM cursors keep resources until released.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            If Not pFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pFeatureCursorJ Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorJ)
                pFeatureCursorJ = Nothing
            End If
            If Not pFeatureCursorD Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorD)
                pFeatureCursorD = Nothing
            End If
            If Not pFeatureCursorU Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorU)
                pFeatureCursorU = Nothing
            End If
            If Not pFeatureCursorB Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursorB)
                pFeatureCursorB = Nothing
            End If
            ' Forcing a collection and waiting for finalizers clears any remaining wrappers for
            ' the COM objects used in the loop.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Function

End Class
