' Runs a downstream trace from each point of a point layer and records the result. Each point goes
' to ApConfigImpact.doRaindropTrace, which returns a trace polyline, a list of the stream segments
' it passed and a cursor over further path rows. The polyline is stored as an ImpactTrace feature.
' Each segment becomes a TracePathDetails row, and segments are grouped into name runs that become
' TracePath rows with running and cumulative distances. OnCreate must run first to capture the
' application and help settings. OnClick then loads the active dataset node and data folders from
' the XML config and calls GenerateImpactTraceWp, which has the framework bind the declared layers
' and passes them to GenerateImpactTraceWk.
Option Strict Off
Option Explicit On
Imports System.Xml
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' The three GUIDs below are the COM identity of this command, so changing any of them makes it a
''' different registered class.
''' </summary>
<ComClass(GenerateImpactTrace.ClassId, GenerateImpactTrace.InterfaceId, GenerateImpactTrace.EventsId)> _
Public Class GenerateImpactTrace
    Inherits BaseCommand

    ''' <summary>
    ''' Folder of preprocessed cataloging units. OnClick reads it from the config, and
    ''' GenerateImpactTraceWk may replace it through a folder dialog and write it back into the
    ''' loaded XML node.
    ''' </summary>
    Private m_globaldatapath As String
    ''' <summary>
    ''' Folder of network cataloging units, filled and updated the same way as m_globaldatapath but
    ''' from the NHDTrace HYDRO_NET layer entry.
    ''' </summary>
    Private m_networkdatapath As String
    ''' <summary>
    ''' TagName of the ApFunctionDataset picked by the ActiveNode attribute. Both OnClick and
    ''' GenerateImpactTraceWk splice it into XPath predicates, so OnClick must set it before the
    ''' worker runs.
    ''' </summary>
    Private m_activenode As String

    ''' <summary>
    ''' Layers bound to map content by the framework in GenerateImpactTraceWp. It stays Nothing when
    ''' binding returns no layers.
    ''' </summary>
    Private m_apLayers As ApLayers

#Region "COM GUIDs"
    Public Const ClassId As String = "c9796017-0db4-4f0b-ae14-ffd2240ccf09"
    Public Const InterfaceId As String = "09df3cfd-657f-44c6-bfe1-0cc560cd5d57"
    Public Const EventsId As String = "8c1d1013-6d14-4b1e-8c73-31d0a3721e1d"
#End Region

    ''' <summary>
    ''' m_app and m_doc are set in OnCreate. m_map, m_activeView and m_mouseCursor are refreshed on
    ''' every OnClick, so the worker always uses the current focus map.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Private m_mouseCursor As IMouseCursor
    Private m_utilsGen As New ApUtilsGen
    ''' <summary>
    ''' Built in OnCreate from the caption text and later handed to the layer-selection form as its
    ''' help topic.
    ''' </summary>
    Private m_helpTopic As String

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration to place the command in the MxCommands category, where ArcMap
    ''' looks for commands to list.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Reverses Reg when the assembly is unregistered.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Sets the captions that BaseCommand exposes. Any failure is reported in a message box instead
    ''' of being thrown to the host.
    ''' </summary>
    Public Sub New()
        Try
            m_caption = "Generate Impact Trace"
            m_category = "ImpactAnalysis"
            m_message = "Generate Impact Trace"
            m_toolTip = "Generate Impact Trace"
            m_name = "GenerateImpactTrace"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' Does work only when the hook is an ArcMap application; for any other host the fields stay
    ''' unset. ApConfig.init loads the named config file before the help file name is read from it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            If TypeOf hook Is IMxApplication Then
                m_app = CType(hook, IApplication)
                m_doc = CType(m_app.Document, IMxDocument)
                ApConfig.init(m_app, "ArcHydroTools.xml")
                m_helpFile = ApConfig.helpFileName
                m_helpTopic = "Generate Impact Trace"
                ' Falls back to the caption when no topic text is given, then converts the text
                ' into the framework's help-topic form.
                m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
                m_helpTopic = ApConfigBasic.ConstructHelpTopic(m_helpTopic)
                m_helpID = 249

            End If
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Stops early when the framework's program manager is missing or the document is unsaved.
    ''' Otherwise it reloads the map and view and reads the config before starting the work.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            If ApConfigWork.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Me.Tooltip, False) Then Exit Sub
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_mouseCursor = New MouseCursorClass
            m_activeView = CType(m_map, IActiveView)

            ' initialization code
            Dim aNode As XmlNode
            Dim layerTagName As String
            Dim xPath As String

            ' XPath to the ImpactAnalysis datasets node. Its ActiveNode attribute decides which
            ' dataset's settings every later lookup uses.
            xPath = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets"

            aNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(xPath, Nothing)
            m_activenode = ApConfigWork.apProgMgr.XMLMgr.GetAttributeValue(aNode, "ActiveNode", Nothing)

            layerTagName = "HYDRO_NET"
            ' DataPath of the GlobalPointDelineation function under the active dataset. When the
            ' node is missing, the field keeps whatever value it already had.
            xPath = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='GlobalPointDelineation']/DataPath"
            aNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(xPath, Nothing)
            If Not aNode Is Nothing Then m_globaldatapath = aNode.InnerText

            ' DataPath of the HYDRO_NET entry in the NHDTrace function's layer list under the
            ' active dataset.
            xPath = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & m_activenode & "']/ApFunction[@TagName='NHDTrace']/" & ApConfigWork.K_LayersNode & "[@TagName='" & layerTagName & "']/DataPath"
            aNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(xPath, Nothing)
            If Not aNode Is Nothing Then m_networkdatapath = aNode.InnerText

            ' Passing 0 means not silent, so the worker's final message is shown to the user.
            GenerateImpactTraceWp(0)

        Catch ex As Exception
            ' An exception whose message is exactly "20000" is dropped without a message box.
            ' Every other exception is reported.
            If StrComp(ex.Message, CStr(20000), CompareMethod.Text) <> 0 Then MsgBox("error in wp: " & ex.Message, MsgBoxStyle.Information, Me.m_caption)
        End Try
    End Sub

#Region "r2.x"
    ''' <summary>
    ''' Declares every input and output layer with its required fields, asks the framework to bind
    ''' them through its selection form, and hands the result to GenerateImpactTraceWk. Errors are
    ''' shown here and not rethrown, so OnClick's handler never sees them.
    ''' </summary>
    Private Sub GenerateImpactTraceWp(ByVal silent As Integer)

        Try

            Dim debuglevel As Integer = IIf(ApConfigBasic.ProgDebugLevel = 0, 0, 1)

            Dim retMsg As String
            Dim theLayer As ApLayer
            Dim theApLayers As ApLayers
            Dim theApFields As ApFields
            Dim theApField As ApField
            Dim retCol As dCollection

            theApLayers = New ApLayers

            ' Input point layer. HYDROID is read for each point, both to delete that point's
            ' earlier traces and to tag the new one.
            theLayer = theApLayers.Create("Point", True, ApLayer.ApLayerType.ArcHydro, ApLayer.ApLayerCreation.CreateNotAllowedInteractive, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "ImpactPoint", "Impact Point", "Impact Point")
            theApFields = theLayer.Fields
            theApField = theApFields.Create("HYDROID", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeInteger)
            theApFields.Add(theApField, theApField.TagName)
            theApLayers.Add(theLayer, theLayer.TagName)

            ' NetworkPoly and CUPolygon are not read in this class. They reach the trace only as
            ' part of the whole collection stored under GLOBALLAYERS.
            theLayer = theApLayers.Create("NetworkPoly", True, ApLayer.ApLayerType.ArcHydro, ApLayer.ApLayerCreation.CreateNotAllowedInteractive, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            theApLayers.Add(theLayer, theLayer.TagName)
            theApFields = theLayer.Fields
            theApField = theApFields.Create("NAME", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeString)
            theApFields.Add(theApField, theApField.TagName)

            theLayer = theApLayers.Create("CUPolygon", True, ApLayer.ApLayerType.ArcHydro, ApLayer.ApLayerCreation.CreateNotAllowedInteractive, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            theApLayers.Add(theLayer, theLayer.TagName)
            theApFields = theLayer.Fields
            theApField = theApFields.Create("NAME", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeString)
            theApFields.Add(theApField, theApField.TagName)

            ' Declared with the same creation mode as the inputs, and not read in this class.
            theLayer = theApLayers.Create("CUImpactTrace", True, ApLayer.ApLayerType.ArcHydro, ApLayer.ApLayerCreation.CreateNotAllowedInteractive, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, True)
            theApLayers.Add(theLayer, theLayer.TagName)
            theApFields = theLayer.Fields
            theApField = theApFields.Create("HYDROID", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeInteger)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("COMID", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeInteger)
            theApFields.Add(theApField, theApField.TagName)

            ' Has the same five fields as TracePath. The worker copies GNIS_NAME, DISTANCE and
            ' CUMDIST from rows in the trace's returned cursor, using the column indexes resolved
            ' on this table.
            theLayer = theApLayers.Create("CUTracePath", True, ApLayer.ApLayerType.Table, ApLayer.ApLayerCreation.CreateNotAllowedInteractive, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, True)
            theApLayers.Add(theLayer, theLayer.TagName)
            theApFields = theLayer.Fields
            theApField = theApFields.Create("FEATUREID", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeInteger)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("SEQUENCEID", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeInteger)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("GNIS_NAME", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeString)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("DISTANCE", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeDouble)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("CUMDIST", ApField.ApFieldMustExist.Required, esriFieldType.esriFieldTypeDouble)
            theApFields.Add(theApField, theApField.TagName)

            ' ImpactTrace, TracePath and TracePathDetails are the outputs and are declared with
            ' CreateTemporary, unlike the layers above.
            theLayer = theApLayers.Create("ImpactTrace", False, ApLayer.ApLayerType.ArcHydro, ApLayer.ApLayerCreation.CreateTemporary, Nothing, esriGeometryType.esriGeometryPolyline, esriFeatureType.esriFTSimple, False)
            theApLayers.Add(theLayer, theLayer.TagName)
            theApFields = theLayer.Fields
            theApField = theApFields.Create("HYDROID", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeInteger)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("IMPACTID", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeInteger)
            theApFields.Add(theApField, theApField.TagName)

            ' One row per run of consecutive segments that share a stream name, plus a sequence-0
            ' row for the distance to the network.
            theLayer = theApLayers.Create("TracePath", False, ApLayer.ApLayerType.Table, ApLayer.ApLayerCreation.CreateTemporary, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, False)
            theApLayers.Add(theLayer, theLayer.TagName)
            theApFields = theLayer.Fields
            theApField = theApFields.Create("FEATUREID", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeInteger)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("SEQUENCEID", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeInteger)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("GNIS_NAME", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeString)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("DISTANCE", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeDouble)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("CUMDIST", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeDouble)
            theApFields.Add(theApField, theApField.TagName)
            ' One row per traced segment. Columns whose tag names match the trace's field list are
            ' filled by position.
            theLayer = theApLayers.Create("TracePathDetails", False, ApLayer.ApLayerType.Table, ApLayer.ApLayerCreation.CreateTemporary, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, False)
            theApLayers.Add(theLayer, theLayer.TagName)
            theApFields = theLayer.Fields
            theApField = theApFields.Create("FEATUREID", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeInteger)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("SEQUENCEID", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeInteger)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("COMID", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeInteger)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("GNIS_ID", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeString)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("GNIS_NAME", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeString)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("REACHCODE", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeString)
            theApFields.Add(theApField, theApField.TagName)
            theApField = theApFields.Create("LENGTHKM", ApField.ApFieldMustExist.ArcHydro, esriFieldType.esriFieldTypeDouble)
            theApFields.Add(theApField, theApField.TagName)

            ' Settings for the framework's selection form, each keyed by a resource string. They
            ' give the caption, help, multi-layer selection, which map to use and which config
            ' node to use.
            retCol = New dCollection
            retCol.Add(m_caption, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.FORM_CAPTION))
            retCol.Add(ApConfig.AppPath() & ApConfig.helpFileName, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.FORM_HELP_FILE))
            retCol.Add(m_helpTopic, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.FORM_HELP_TOPIC))
            retCol.Add(1, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.FORM_MULTI_LAYER_SELECT)) '- indicate form support selecting multiple layers for input
            retCol.Add(m_map.Name, ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.FORM_MAP_NAME)) '- specify which map to use
            retCol.Add(ApConfig.ConfigNodeName("ArcHydroTools.xml"), ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.FORM_XML_CONFIG_NAME)) '- specify which XML config file to use
            ' Returns Nothing on failure. Otherwise the returned collection holds either the bound
            ' layers or an ApError.
            retCol = ApConfigWork.apProgMgr.GetApLayersByCollection(theApLayers, retCol)
            If retCol Is Nothing Then
                retMsg = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(retMsg)
            End If

            m_apLayers = CType(retCol.GetValue(CInt(ApDictionaryKeyConstants.RETURN_APLAYERS)), ApLayers)
            ' When no layers come back, the method only throws if an ApError is present and its
            ' message is not "20000". Otherwise it ends quietly.
            If m_apLayers Is Nothing Then
                Dim anApError As ApError
                anApError = CType(retCol.GetValue(CInt(ApDictionaryKeyConstants.RETURN_APERROR)), ApError)
                If Not anApError Is Nothing Then
                    retMsg = "Problem with input themes.  Operation cancelled!"
                    If anApError.Message <> CStr(20000) Then
                        retMsg = anApError.ToString & " " & retMsg
                        Throw New ApplicationException(retMsg)
                    End If
                End If
            Else
                If m_apLayers.Count = 0 Then
                    retMsg = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(retMsg)
                End If
                ' Caption is the BaseCommand property that was set in the constructor.
                retMsg = GenerateImpactTraceWk(m_apLayers, Caption)

                If retMsg <> "" And silent = 0 Then MsgBox(retMsg, MsgBoxStyle.Information, Caption)
            End If
        Catch ex As Exception
            ' Shows the full exception text, stack included, and then ends normally.
            MsgBox(ex.ToString, MsgBoxStyle.Information, "ImpactTraceWp")
        End Try
    End Sub

    ''' <summary>
    ''' Needs apLayers to hold the tags Point, ImpactTrace, TracePathDetails, TracePath and
    ''' CUTracePath. It returns a message for the caller to show, which is empty or Nothing when the
    ''' user cancels or a data folder cannot be found. Every point gets its own edit session, so
    ''' points finished before a failure stay saved.
    ''' </summary>
    Public Function GenerateImpactTraceWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        Dim aPointLayer As ApLayer
        Dim aPointFClass As IFeatureClass
        Dim aPointFields As ESRI.PRIREFEN.ApFramework.ApFields
        Dim aPointHydroID As ApField

        Dim anImpactTable As ApLayer
        Dim anImpactTFields As ApFields
        Dim anImpactFeatureClass As IFeatureClass
        Dim anImpactFeature As IFeature

        Dim impactHydroID As ApField
        Dim impactImpactID As ApField

        Dim aTracePathDetailsTable As ApLayer
        Dim aTracePathDetailsFields As ApFields


        Dim tracePathDetailsHydroID As ApField 'FEATUREID
        Dim tracePathDetailsSequeceID As ApField
        Dim tracePathDetailsGNIS_NAME As ApField

        Dim aTracePathTable As ApLayer
        Dim aTracePathFields As ApFields

        Dim tracePathHydroID As ApField
        Dim tracePathSequeceID As ApField
        Dim tracePathGNIS_NAME As ApField
        Dim tracePathDISTANCE As ApField
        Dim tracePathCUMDIST As ApField

        Dim aCUTracePathTable As ApLayer
        Dim aCUTracePathFields As ApFields

        Dim cutracePathHydroID As ApField
        Dim cutracePathSequeceID As ApField
        Dim cutracePathGNIS_NAME As ApField
        Dim cutracePathDISTANCE As ApField
        Dim cutracePathCUMDIST As ApField

        Dim retMsg As String

        Dim aPointFeatureCursor As IFeatureCursor
        Dim aPointFeature As IFeature
        Dim qf As IQueryFilter
        Dim aTracePathTableRowBuffer As IRow
        Dim tracePath As IPolyline
        Dim aTracePathTableFeatureCursor As ICursor
        Dim atracePathTableRow As IRow
        Dim aPointFeatureWorkspace As IWorkspace
        Dim networkname As String
        Dim hydroIDvalue As Object
        Dim fd As System.Windows.Forms.FolderBrowserDialog
        Dim conf As String
        Dim xpath As String
        Dim aNode As XmlNode
        Dim incrementaldist As Double
        Dim searchtolscale As Double
        Dim searchtolscalegeo As Double
        Dim hashoutput As Hashtable
        Dim hydroidfieldvalue() As String
        Dim distunits As String
        Dim convfactor As Double
        Dim xym3units As ApConfigBasic.OtherUnit
        Dim dDistance As Double
        Dim selectionCount As Long
        Dim selectionSet As ISelectionSet
        Dim noSelection As Boolean
        Dim fieldnameindex As Integer
        Dim incrementalindex As Integer

        Try
            ' UpdateFieldsIndex maps each declared field to its column in the real class. Every
            ' .index used below relies on this step.
            aPointLayer = apLayers.GetApLayerByTagName("Point")
            Dim pflayer As IFeatureLayer = aPointLayer.pLayer
            aPointFClass = pflayer.FeatureClass
            aPointFields = aPointLayer.Fields
            aPointFields.UpdateFieldsIndex(aPointFClass)
            aPointHydroID = aPointFields.GetApFieldByTagName("HYDROID")

            anImpactTable = apLayers.GetApLayerByTagName("ImpactTrace")
            anImpactFeatureClass = CType(anImpactTable.pLayer, IFeatureLayer).FeatureClass
            anImpactTFields = anImpactTable.Fields
            anImpactTFields.UpdateFieldsIndex(anImpactFeatureClass)
            impactHydroID = anImpactTFields.GetApFieldByTagName("HYDROID")
            impactImpactID = anImpactTFields.GetApFieldByTagName("IMPACTID")

            aTracePathDetailsTable = apLayers.GetApLayerByTagName("TracePathDetails")
            Dim pdtTable As ITable = aTracePathDetailsTable.pTable
            aTracePathDetailsFields = aTracePathDetailsTable.Fields
            aTracePathDetailsFields.UpdateFieldsIndex(pdtTable)
            tracePathDetailsHydroID = aTracePathDetailsFields.GetApFieldByTagName("FEATUREID")
            tracePathDetailsSequeceID = aTracePathDetailsFields.GetApFieldByTagName("SEQUENCEID")
            tracePathDetailsGNIS_NAME = aTracePathDetailsFields.GetApFieldByTagName("GNIS_NAME")

            aTracePathTable = apLayers.GetApLayerByTagName("TracePath")
            Dim ptTable As ITable = aTracePathTable.pTable
            aTracePathFields = aTracePathTable.Fields
            aTracePathFields.UpdateFieldsIndex(ptTable)
            tracePathHydroID = aTracePathFields.GetApFieldByTagName("FEATUREID")
            tracePathSequeceID = aTracePathFields.GetApFieldByTagName("SEQUENCEID")
            tracePathGNIS_NAME = aTracePathFields.GetApFieldByTagName("GNIS_NAME")
            tracePathDISTANCE = aTracePathFields.GetApFieldByTagName("DISTANCE")
            tracePathCUMDIST = aTracePathFields.GetApFieldByTagName("CUMDIST")

            ' This table may not be bound. Its field indexes are resolved only when it is.
            aCUTracePathTable = apLayers.GetApLayerByTagName("CUTracePath")
            Dim cuptTable As ITable = aCUTracePathTable.pTable

            If Not cuptTable Is Nothing Then
                aCUTracePathFields = aCUTracePathTable.Fields
                aCUTracePathFields.UpdateFieldsIndex(cuptTable)
                cutracePathHydroID = aCUTracePathFields.GetApFieldByTagName("FEATUREID")
                cutracePathSequeceID = aCUTracePathFields.GetApFieldByTagName("SEQUENCEID")
                cutracePathGNIS_NAME = aCUTracePathFields.GetApFieldByTagName("GNIS_NAME")
                cutracePathDISTANCE = aCUTracePathFields.GetApFieldByTagName("DISTANCE")
                cutracePathCUMDIST = aCUTracePathFields.GetApFieldByTagName("CUMDIST")
            End If

            networkname = "HYDRO_NET"

            ' XPath of the active dataset node. It is reused for the data-path and unit lookups
            ' and is also passed to the trace as CustomFunctionNode.
            conf = "FrameworkConfig/" & ApConfig.ConfigNodeName("ArcHydroTools.xml") & "/ProgParams/ApFunctionConfigs/ApFunctionConfig[@Name='ImpactAnalysis']/ApFunctionDatasets/ApFunctionDataset[@TagName='" & Me.m_activenode & "']"

            ' Prompts only when the path is empty or the folder does not exist. The dialog result
            ' is ignored, and on cancel SelectedPath stays empty, which the next check catches.
            If m_globaldatapath = "" Or Not System.IO.Directory.Exists(m_globaldatapath) Then
                fd = New System.Windows.Forms.FolderBrowserDialog
                fd.Description = "Select the data path to the preprocessed cataloging units"
                fd.ShowNewFolderButton = False
                fd.ShowDialog()
                m_globaldatapath = fd.SelectedPath
                fd.Dispose()
                fd = Nothing

                xpath = conf & "/ApFunction[@TagName='GlobalPointDelineation']/DataPath"
                aNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(xpath, Nothing)
                If Not aNode Is Nothing Then aNode.InnerText = m_globaldatapath
            End If

            ' An early return gives back retMsg while it is still unassigned. Visual Basic treats
            ' that as equal to "", so the caller shows nothing.
            If m_globaldatapath = "" Or Not System.IO.Directory.Exists(m_globaldatapath) Then Return retMsg

            If m_networkdatapath = "" Or Not System.IO.Directory.Exists(m_networkdatapath) Then
                fd = New System.Windows.Forms.FolderBrowserDialog
                fd.Description = "Select the data path to the network cataloging units"
                fd.ShowNewFolderButton = False
                fd.ShowDialog()
                m_networkdatapath = fd.SelectedPath
                fd.Dispose()
                fd = Nothing

                xpath = conf & "/ApFunction[@TagName='NHDTrace']/" & ApConfigWork.K_LayersNode & "[@TagName='" & networkname & "']/DataPath"
                aNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(xpath, Nothing)
                If Not aNode Is Nothing Then aNode.InnerText = m_networkdatapath
            End If

            If m_networkdatapath = "" Or Not System.IO.Directory.Exists(m_networkdatapath) Then Return retMsg

            ' Unit text is trimmed and upper-cased, so " km " matches "KM". Unknown codes fall
            ' back to meters.
            distunits = ""
            xpath = conf & "/ApFunction[@TagName='NHDTrace']/DistanceUnit"
            aNode = ApConfigWork.apProgMgr.XMLMgr.GetNodeByName(xpath, Nothing)
            If Not aNode Is Nothing Then
                distunits = Trim(UCase(aNode.InnerXml))
            End If

            ' With no unit configured the factor stays 1 and distances are written in dataset
            ' units. Otherwise getDatasetLinearUnitConv receives convfactor to fill from the
            ' ImpactTrace dataset's linear unit, and every distance written below is multiplied by
            ' it.
            convfactor = 1
            Dim pGDs As IGeoDataset = anImpactFeatureClass
            If distunits <> "" Then
                Select Case distunits
                    Case "M"
                        xym3units = ApConfigBasic.OtherUnit.Meter
                    Case "KM"
                        xym3units = ApConfigBasic.OtherUnit.Kilometer
                    Case "MI"
                        xym3units = ApConfigBasic.OtherUnit.Mile
                    Case "FT"
                        xym3units = ApConfigBasic.OtherUnit.Foot
                    Case Else
                        xym3units = ApConfigBasic.OtherUnit.Meter
                End Select
                Dim convfactorpower As Double = 1
                Dim convfactorname0 As String = ""
                Dim convfactorname2 As String = ""
                ApConfig.getDatasetLinearUnitConv(pGDs, xym3units, convfactor, convfactorpower, convfactorname0, convfactorname2)
            End If

            ' Fixed search tolerances passed to the trace under the SearchTolScale and
            ' SearchTolScaleGeo keys.
            searchtolscale = 15
            searchtolscalegeo = 0.05

            ' The hashtable is both the trace's input and its output. Each call's returned table
            ' is passed into the next call, so the inputs set here carry over from point to point.
            hashoutput = New Hashtable
            ApConfigBasic.HashtableAddValue(hashoutput, "XMLPATH", "", False)
            ApConfigBasic.HashtableAddValue(hashoutput, "XMLCONFIG", "ArcHydroTools.xml", False)
            ApConfigBasic.HashtableAddValue(hashoutput, "SearchTolScale", searchtolscale, False)
            ApConfigBasic.HashtableAddValue(hashoutput, "SearchTolScaleGeo", searchtolscalegeo, False)
            ApConfigBasic.HashtableAddValue(hashoutput, "NetworkName", networkname, True)
            ApConfigBasic.HashtableAddValue(hashoutput, "CustomFunctionNode", conf, True)
            ApConfigBasic.HashtableAddValue(hashoutput, "GLOBALLAYERS", apLayers, True)

            ' Gives a cursor over the selected features, or over all features when noSelection is
            ' set, along with the selection set to restore later. A non-empty return means the
            ' selection could not be read.
            retMsg = ApConfig.GetSelectionFeatureLayer(pflayer, aPointFeatureCursor, selectionCount, selectionSet, noSelection)
            If retMsg <> "" Then
                retMsg = "Could not get the selection set for " & aPointLayer.Name & "."
                Return retMsg
            ElseIf noSelection Then
                ' OK falls through and processes every feature. Cancel returns an empty message so
                ' nothing is shown.
                Select Case MsgBox("There are no selected features in the layer " & aPointLayer.Name & "." & vbCrLf & "Do you want to process all the features?", MsgBoxStyle.OkCancel, Me.m_caption)
                    Case MsgBoxResult.Cancel
                        retMsg = ""
                        Return retMsg
                End Select
            End If

            aPointFeature = aPointFeatureCursor.NextFeature
            ' Workspace of the ImpactTrace class, where each point's edit session is opened.
            aPointFeatureWorkspace = CType(anImpactFeatureClass, IDataset).Workspace

            Dim fieldindex As Integer
            m_mouseCursor.SetCursor(2)
            Do Until aPointFeature Is Nothing
                hydroIDvalue = Nothing
                ' A null HYDROID leaves hydroIDvalue as Nothing. The point is still traced, but no
                ' old traces are deleted and IMPACTID is left unset.
                If Not IsDBNull(aPointFeature.Value(aPointHydroID.index)) Then
                    hydroIDvalue = aPointFeature.Value(aPointHydroID.index)
                End If
                ' Removes earlier traces of this point so a rerun replaces them instead of adding
                ' duplicates. For example, HYDROID 17 gives the filter IMPACTID=17.
                If IsNumeric(hydroIDvalue) Then
                    Dim pTable As ITable
                    pTable = anImpactFeatureClass
                    qf = New QueryFilter
                    qf.WhereClause = impactImpactID.Name & "=" & CInt(hydroIDvalue)
                    pTable.DeleteSearchedRows(qf)
                End If

                ' ShapeCopy passes a copy, so the trace cannot change the point's own geometry.
                hashoutput = ApConfigImpact.doRaindropTrace(aPointFeature.ShapeCopy, m_map, True, hashoutput)

                retMsg = ApConfigBasic.HashtableGetString(hashoutput, "RETURNMSG", "")
                ' A message from the trace is shown, but processing goes on for this point.
                If retMsg <> "" Then MsgBox(retMsg, MsgBoxStyle.OkOnly, Me.m_caption)

                ' Opens a session and an operation for this point only. They are closed and saved
                ' at the end of the loop body, or discarded in the Catch block.
                ApConfigWork.Editor.StartEditing(aPointFeatureWorkspace)
                ApConfigWork.Editor.StartOperation()

                ' TRACEPATH is the polyline that becomes the new ImpactTrace feature's shape.
                tracePath = ApConfigBasic.HashtableGetValue(hashoutput, "TRACEPATH", Nothing, True)

                anImpactFeature = anImpactFeatureClass.CreateFeature
                anImpactFeature.Shape = tracePath
                If IsNumeric(hydroIDvalue) Then
                    anImpactFeature.Value(impactImpactID.index) = CInt(hydroIDvalue)
                End If
                anImpactFeature.Store()

                ' Read back after Store. This value is written as FEATUREID on every details and
                ' path row for this point.
                Dim IMPACTID As Object
                IMPACTID = anImpactFeature.Value(impactHydroID.index)

                ' Per-point counters. Path sequence 0 is the leg to the network, so named runs
                ' start numbering at 1.
                incrementaldist = 0
                Dim nvalue As Integer = 1
                Dim updaterow As Boolean = False
                Dim gnisname As String = ""
                Dim htseq As New Hashtable
                Dim tphash As New Hashtable
                Dim fieldlist() As String
                Dim fieldvalues() As String
                Dim fieldlayername As String
                Dim pField As ApField
                Dim aTracePathDetailsTableRowBuffer As IRow
                'primary fields
                hydroidfieldvalue = ApConfigBasic.HashtableGetValue(hashoutput, "FIELDLIST", Nothing, True)
                Dim pathlength As Double
                pathlength = ApConfigBasic.HashtableGetValue(hashoutput, "DISTTONETWORK", 0, True)
                aTracePathTableFeatureCursor = ApConfigBasic.HashtableGetValue(hashoutput, "CUTRACEPATHCURSOR", Nothing, True)
                If Not hydroidfieldvalue Is Nothing Then
                    ' Maps each position in the header to a column in the details table (htseq).
                    ' It also records which positions hold GNIS_NAME and DISTANCE. For example,
                    ' "COMID|GNIS_NAME|DISTANCE" gives fieldnameindex 1 and incrementalindex 2.
                    fieldlist = Split(hydroidfieldvalue(0), "|", , CompareMethod.Binary)
                    'dtpath insert
                    For fieldindex = 0 To fieldlist.Length - 1
                        fieldlayername = fieldlist(fieldindex)
                        pField = aTracePathDetailsFields.GetApFieldByTagName(fieldlayername)
                        If Not pField Is Nothing Then
                            ApConfigBasic.HashtableAddValue(htseq, fieldindex, pField.index, True)
                            If Trim(UCase(fieldlayername)) = "GNIS_NAME" Then
                                fieldnameindex = fieldindex
                            End If
                        End If
                        If Trim(UCase(fieldlayername)) = "DISTANCE" Then
                            incrementalindex = fieldindex
                        End If
                        pField = aTracePathFields.GetApFieldByTagName(fieldlayername)
                        If Not pField Is Nothing Then
                            ApConfigBasic.HashtableAddValue(tphash, fieldindex, pField.index, True)
                        End If
                    Next
                    ' Sequence-0 rows take their name from the first segment and their length from
                    ' DISTTONETWORK. For example, a length of 250 with a factor of 0.001 gives
                    ' 0.25 for both DISTANCE and CUMDIST.
                    aTracePathDetailsTableRowBuffer = pdtTable.CreateRow
                    fieldvalues = Split(hydroidfieldvalue(1), "|", , CompareMethod.Binary)
                    gnisname = fieldvalues(fieldnameindex)
                    If gnisname = "" Then gnisname = "Unnamed stream"

                    aTracePathDetailsTableRowBuffer.Value(tracePathDetailsHydroID.index) = IMPACTID
                    aTracePathDetailsTableRowBuffer.Value(tracePathDetailsSequeceID.index) = 0
                    aTracePathDetailsTableRowBuffer.Value(tracePathDetailsGNIS_NAME.index) = gnisname
                    aTracePathDetailsTableRowBuffer.Store()

                    aTracePathTableRowBuffer = ptTable.CreateRow
                    aTracePathTableRowBuffer.Value(tracePathHydroID.index) = IMPACTID
                    aTracePathTableRowBuffer.Value(tracePathSequeceID.index) = 0
                    aTracePathTableRowBuffer.Value(tracePathGNIS_NAME.index) = gnisname
                    aTracePathTableRowBuffer.Value(tracePathDISTANCE.index) = pathlength * convfactor
                    aTracePathTableRowBuffer.Value(tracePathCUMDIST.index) = pathlength * convfactor
                    aTracePathTableRowBuffer.Store()
                    incrementaldist = incrementaldist + (pathlength * convfactor)

                    ' Each segment gets its own details row. A new path row starts at the first
                    ' segment, when an unnamed run reaches a named stream, or when the name
                    ' changes; otherwise the current row grows. For example, names A, A, blank,
                    ' blank, B with lengths 1 to 5 give the rows A 3, Unnamed stream 7 and B 5.
                    For fieldindex = 1 To hydroidfieldvalue.Length - 1
                        fieldvalues = Split(hydroidfieldvalue(fieldindex), "|", , CompareMethod.Binary)

                        aTracePathDetailsTableRowBuffer = pdtTable.CreateRow
                        If fieldindex = 1 Then
                            aTracePathTableRowBuffer = ptTable.CreateRow
                            updaterow = True
                        ElseIf gnisname = "Unnamed stream" Then
                            If Trim(fieldvalues(fieldnameindex)) <> "" Then
                                aTracePathTableRowBuffer = ptTable.CreateRow
                                updaterow = True
                            End If
                        ElseIf gnisname <> fieldvalues(fieldnameindex) Then
                            aTracePathTableRowBuffer = ptTable.CreateRow
                            updaterow = True
                        End If

                        aTracePathDetailsTableRowBuffer.Value(tracePathDetailsHydroID.index) = IMPACTID
                        aTracePathDetailsTableRowBuffer.Value(tracePathDetailsSequeceID.index) = fieldindex


                        gnisname = Trim(fieldvalues(fieldnameindex))
                        If gnisname = "" Then gnisname = "Unnamed stream"
                        aTracePathDetailsTableRowBuffer.Value(tracePathDetailsGNIS_NAME.index) = gnisname

                        ' Copies every positional value except the name, which was already written
                        ' in normalized form, into its mapped details column. Positions without a
                        ' matching column are skipped, and values that fail conversion are ignored
                        ' one field at a time.
                        For pj As Integer = 0 To fieldvalues.Length - 1
                            If pj <> fieldnameindex Then
                                Try
                                    If IsNumeric(ApConfigBasic.HashtableGetValue(htseq, pj, Nothing, True)) Then
                                        aTracePathDetailsTableRowBuffer.Value(CInt(ApConfigBasic.HashtableGetValue(htseq, pj, Nothing, True))) = fieldvalues(pj)
                                    End If
                                Catch ex As Exception

                                End Try
                            End If
                        Next
                        aTracePathDetailsTableRowBuffer.Store()

                        ' A new run's DISTANCE starts at this segment's length. A continuing run
                        ' adds the length to dDistance on the row buffer it is still holding.
                        If updaterow Then
                            aTracePathTableRowBuffer.Value(tracePathHydroID.index) = IMPACTID
                            aTracePathTableRowBuffer.Value(tracePathSequeceID.index) = nvalue
                            aTracePathTableRowBuffer.Value(tracePathGNIS_NAME.index) = gnisname
                            dDistance = CType(fieldvalues(incrementalindex), Double) * convfactor
                            aTracePathTableRowBuffer.Value(tracePathDISTANCE.index) = dDistance

                            nvalue = nvalue + 1
                            updaterow = False
                        Else
                            dDistance = dDistance + (CType(fieldvalues(incrementalindex), Double) * convfactor)
                            aTracePathTableRowBuffer.Value(tracePathDISTANCE.index) = dDistance
                        End If
                        ' A distance that is not numeric leaves the running total as it was,
                        ' without stopping the loop.
                        Try
                            incrementaldist = incrementaldist + (CType(fieldvalues(incrementalindex), Double) * convfactor)
                        Catch ex As Exception

                        End Try
                        ' The path row is stored again after every segment, so each run ends up
                        ' with the total and cumulative distance as of its last segment.
                        aTracePathTableRowBuffer.Value(tracePathCUMDIST.index) = incrementaldist
                        aTracePathTableRowBuffer.Store()
                    Next
                End If

                ' Rows from the trace's CUTracePath cursor are appended after the traced segments
                ' and continue the sequence numbers. DISTANCE is copied unchanged, and CUMDIST is
                ' offset by the distance so far, for example 12.5 plus a stored 3 gives 15.5.
                If Not aTracePathTableFeatureCursor Is Nothing Then
                    atracePathTableRow = aTracePathTableFeatureCursor.NextRow()
                    Do Until atracePathTableRow Is Nothing
                        aTracePathTableRowBuffer = ptTable.CreateRow
                        aTracePathTableRowBuffer.Value(tracePathHydroID.index) = IMPACTID
                        aTracePathTableRowBuffer.Value(tracePathSequeceID.index) = nvalue
                        aTracePathTableRowBuffer.Value(tracePathGNIS_NAME.index) = atracePathTableRow.Value(cutracePathGNIS_NAME.index)
                        aTracePathTableRowBuffer.Value(tracePathDISTANCE.index) = atracePathTableRow.Value(cutracePathDISTANCE.index)
                        aTracePathTableRowBuffer.Value(tracePathCUMDIST.index) = incrementaldist + atracePathTableRow.Value(cutracePathCUMDIST.index)
                        nvalue = nvalue + 1
                        aTracePathTableRowBuffer.Store()

                        atracePathTableRow = aTracePathTableFeatureCursor.NextRow()
                    Loop

                    If Not aTracePathTableFeatureCursor Is Nothing Then
                        ' Setting the cursor to Nothing after releasing it stops the Finally block
                        ' from releasing it a second time.
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(aTracePathTableFeatureCursor)
                        aTracePathTableFeatureCursor = Nothing
                    End If
                End If

                ' Marks the INTERSECTPOINT returned by the trace with a graphic point on the map,
                ' when one is returned.
                Dim mpoint As IPoint = ApConfigBasic.HashtableGetValue(hashoutput, "INTERSECTPOINT", Nothing, True)
                If Not mpoint Is Nothing Then
                    ApConfigWork.apProgMgr.pUtils.AddGraphicPoint(mpoint, m_map, 12, Nothing, 0, "pnt", False, 0, False)
                End If

                ' Saves this point's edits before the next feature is fetched.
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(True)

                aPointFeature = aPointFeatureCursor.NextFeature()
            Loop

            ' Puts back the selection set captured at the start. When nothing was selected there
            ' is nothing to restore.
            If Not noSelection Then
                ApConfig.ReAssignSelectionSet(m_map, pflayer, selectionSet)
            End If

            m_activeView.Refresh()
            retMsg = "Generate Impact Trace successfully completed"
        Catch ex As Exception
            ' Discards any edit session still open from the point that failed, then rethrows so
            ' GenerateImpactTraceWp reports the error.
            If ApConfigWork.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfigWork.Editor.StopOperation("")
                ApConfigWork.Editor.StopEditing(False)
            End If
            retMsg = CStr(20003)
            Throw ex
        Finally
            ' Runs on every exit path: refreshes the view and releases the COM workspace and any
            ' cursors still held.
            m_activeView.Refresh()
            If Not aPointFeatureWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(aPointFeatureWorkspace)
                aPointFeatureWorkspace = Nothing
            End If
            If Not aPointFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(aPointFeatureCursor)
                aPointFeatureCursor = Nothing
            End If
            If Not aTracePathTableFeatureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(aTracePathTableFeatureCursor)
                aTracePathTableFeatureCursor = Nothing
            End If
        End Try

        Return retMsg

    End Function
#End Region

    ''' <summary>
    ''' The command is always enabled. Missing prerequisites are checked in OnClick instead.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property


End Class
