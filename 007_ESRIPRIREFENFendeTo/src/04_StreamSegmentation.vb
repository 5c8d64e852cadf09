' Adds an ArcMap command that opens a stream segmentation geoprocessing tool in a modal dialog
' with three grid layer names already filled in, then records the result in the map's XML
' configuration. OnCreate keeps the hook as the application and enables the command only in
' ArcMap. OnClick checks that the document is saved and that a raster license is available, finds
' the tool in ArcToolbox and shows it. When the dialog reports that the tool ran, the StreamLink
' layer entry is cloned as a LinkGrid entry under the same parent, replacing any earlier LinkGrid
' entry. The four layer entries are then copied into the target configuration node.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

<ComClass(StreamSegmentation.ClassId, StreamSegmentation.InterfaceId, StreamSegmentation.EventsId), _
ProgId("ESRI.PRIREFEN.FendeTo.StreamSegmentation")> Public NotInheritable Class StreamSegmentation
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs, passed to ComClass above, fix the COM identity of the class, its
    ''' interface and its events, so ArcMap customizations that refer to them depend on them staying
    ''' the same.
    ''' </summary>
    Public Const ClassId As String = "04d36263-2911-4abd-835e-046c3e618220"
    Public Const InterfaceId As String = "33349dcc-a9ab-4cdb-8d2f-224c2e2f905d"
    Public Const EventsId As String = "79d4146e-316c-47e2-ab20-d2ae624c7aa8"
#End Region

    Private m_application As IApplication
#Region "COM Registration Function(s)"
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

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, so the key takes the
        ' form HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' The command name is the category and the caption joined by an underscore.
    ''' </summary>
    Public Sub New()
        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Stream Segmentation"
        m_message = m_caption
        m_toolTip = m_caption
        m_name = m_category & "_" & m_caption
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        ' When hook is Nothing, neither m_application nor m_enabled is set here.
        If Not hook Is Nothing Then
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
        Try

            ' The click stops before any work if the document has not been saved, and the message
            ' box is the only feedback the user gets.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", "", True) Then
                Dim exMessage As String = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            Dim exMsg As String = ""
            ' The license helper reports a problem by filling exMsg instead of returning a value,
            ' so an empty string means the check passed.
            RasterHelper.CheckSpatialAnalystLicense(exMsg)
            If (exMsg <> "") Then
                MsgBox(exMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If


            Dim uid As New UID
            uid.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            ' The ArcToolbox extension is found through a UID whose Value holds a ProgID string,
            ' not a GUID.
            Dim arcToolboxExt As IArcToolboxExtension = m_application.FindExtensionByCLSID(uid)
            Dim toolbox As IArcToolbox = arcToolboxExt.ArcToolbox

            Dim gpTool As IGPTool
            ' A lookup that throws is ignored here, so both a thrown error and a missing tool end
            ' at the Nothing check below.
            Try
                gpTool = toolbox.GetToolbyNameString("StreamSegmentation_archydro")
            Catch ex As Exception
            End Try
            If gpTool Is Nothing Then
                MsgBox("StreamSegmentation tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Exit Sub
            End If
            Dim toolCmdHelper As IGPToolCommandHelper2
            toolCmdHelper = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelperClass
            toolCmdHelper.SetTool(gpTool)
            'populate widgets
            Dim layers As New List(Of String)
            layers.Add("StreamGrid")
            layers.Add("FlowAccGrid")
            layers.Add("StreamLink")
            ' The array holds plain layer names, and Validate matches them to the tool's
            ' parameters by position.
            Dim gpLayers As IArray = New ESRI.ArcGIS.esriSystem.Array
            For Each layerName As String In layers
                gpLayers.Add(layerName)
            Next
            gpTool.Validate(gpLayers, False, Nothing)
            Dim created As Boolean = True
            ' InvokeModal blocks until the dialog closes and writes the outcome back into created,
            ' which is passed by reference.
            toolCmdHelper.InvokeModal(m_application.hWnd, gpLayers, created, Nothing)
            If (created = True) Then
                ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
                Dim configNodeName As String = ApConfig.ConfigNodeName("BrinoDor.xml")
                ' If the configuration file yields no node name, GeoHMSConfig is used instead.
                If configNodeName = "" Then configNodeName = "GeoHMSConfig"
                Dim myMap As IMap = ApConfigWork.pApProgMgr.pMap
                If Not myMap Is Nothing Then
                    Dim mapName As String = myMap.Name
                    mapName = ApConfigWork.pApProgMgr.GetXMLMapName(mapName)
                    ' The path runs from the root node through the hydro configuration node and
                    ' the map views to the map view whose TagName equals the map's XML name, and
                    ' ends at its layers node.
                    Dim xPath As String = ApConfigWork.K_RootNodeName & "/" & HMSConfig.C_HydroConfigNodeName & "/" & ApConfigWork.K_MapViews & "/" & ApConfigWork.K_MapView & "[@TagName='" & mapName & "']/" & ApConfigWork.K_LayersNode

                    'save the LinkGrid as a copy of the StreamLink
                    Dim copyLayerPath As String = xPath & "/" & ApConfigWork.K_LayerNode & "[@TagName='StreamLink']"
                    Dim pApLayer As ApLayer
                    ' The StreamLink entry is the template for LinkGrid, and its parent node is
                    ' where the copy is inserted.
                    pApLayer = ApConfigWork.pApProgMgr.GetApLayerByTagName("StreamLink", "", copyLayerPath)
                    Dim copyXmlNode As XmlNode = pApLayer.XMLNode
                    Dim copyXmlParentNode As XmlNode = copyXmlNode.ParentNode

                    copyLayerPath = xPath & "/" & ApConfigWork.K_LayerNode & "[@TagName='LinkGrid']"
                    Dim mXmlNode As XmlNode = ApConfigWork.pApProgMgr.XMLMgr.GetNodeByName(copyLayerPath, ApConfigWork.pApProgMgr.XMLInMXD)
                    ' Removing an existing LinkGrid node first means repeated runs do not leave
                    ' two LinkGrid entries under the same parent.
                    If Not mXmlNode Is Nothing Then
                        copyXmlParentNode.RemoveChild(mXmlNode)
                    End If

                    ' The clone keeps every StreamLink setting except the tag and the description
                    ' that are replaced here.
                    Dim npApLayer As ApLayer = pApLayer.Clone()
                    npApLayer.TagName = "LinkGrid"
                    npApLayer.Desc = "Link Grid"

                    ' ToXMLNode writes the clone under the StreamLink parent node. LinkGrid is
                    ' then added to the list, so the copy step moves four entries instead of
                    ' three.
                    Dim newNode As XmlNode = npApLayer.ToXMLNode(ApConfigWork.pApProgMgr.XMLInMXD, copyXmlParentNode, 7)
                    'add the linkgrid to the list of layers 
                    layers.Add("LinkGrid")

                    'copy the layer and its params to the GeoHMSConfig 
                    HMSConfig.CopyApLayerConfigNodes(layers, mapName, HMSConfig.C_HydroConfigNodeName, configNodeName, True)
                End If

            End If
        Catch ex As Exception
            ' Any failure in the whole sequence, including a layer or node that cannot be found,
            ' is shown with the full exception text.
            MsgBox(ex.ToString)
        End Try
    End Sub
End Class
