' Provides an ArcMap command that opens the Arc Hydro Fill Sinks geoprocessing tool in its modal
' dialog, seeded with DEM, HydroDEM and DerangedPoly, and then updates the map's layer
' configuration. OnCreate keeps the hook and enables the command only inside ArcMap. OnClick stops
' early unless the document is saved, a Spatial Analyst license is available and the tool is found
' in ArcToolbox. After the dialog is confirmed, it makes sure the map view has a RawDEM layer
' entry cloned from HydroDEM. It then copies the listed layer entries from the hydro configuration
' node into the configuration node named by BrinoDor.xml.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Windows.Forms
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Xml


<ComClass(FillSinks.ClassId, FillSinks.InterfaceId, FillSinks.EventsId), _
ProgId("ESRI.PRIREFEN.FendeTo.FillSinks")> _
Public NotInheritable Class FillSinks
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    ''' <summary>
    ''' COM identities for this command; ArcMap registration is keyed on the class GUID.
    ''' </summary>
    Public Const ClassId As String = "ecc1a337-0a28-4ca8-b067-3766865e6d69"
    Public Const InterfaceId As String = "a6b87436-6f07-4a35-be61-4fb57244f4e1"
    Public Const EventsId As String = "386868f8-887d-4513-9f1b-9001d3c7260b"
    Private m_application As ESRI.ArcGIS.Framework.IApplication

#Region "ArcGIS Component Category Registrar generated code"
    <ComRegisterFunction()> <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComVisible(False)> <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces yield literal braces, giving
        ' HKEY_CLASSES_ROOT\CLSID\{ecc1a337-0a28-4ca8-b067-3766865e6d69} for this class.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub
#End Region

    Public Sub New()
        MyBase.New()
        MyBase.m_category = "GARNEMEX-GeoHMS" 'localizable text 
        MyBase.m_caption = "Fill Sinks"  'localizable text 
        MyBase.m_message = Me.m_caption   'localizable text 
        MyBase.m_toolTip = Me.m_caption  'localizable text 
        ' The name becomes "GARNEMEX-GeoHMS_Fill Sinks" and must stay unique among commands.
        MyBase.m_name = m_category & "_" & m_caption  'unique id, non-localizable (e.g. "MyCategory_ArcCatalogCommand") 
    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With a null hook, m_application stays unset and m_enabled keeps its base class value.
        If Not hook Is Nothing Then
            m_application = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If

        End If


    End Sub


    Public Overrides Sub OnClick()
        Dim mErrorString As String

        Try
            'Check if map is potentially ok
            Dim bDocSaved As Boolean = _
                apProgMgr.pUtils.IsDocumentSaved(m_application, "", "", True)


            If Not bDocSaved Then

                mErrorString = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(mErrorString, MsgBoxStyle.Information, m_caption)
                Exit Sub

            End If

            'Check if spatial analyst is checked out
            RasterHelper.CheckSpatialAnalystLicense(mErrorString)
            ' VB treats a Nothing string as equal to an empty one, so if the license check leaves
            ' the text unset, execution continues.
            If mErrorString <> "" Then
                MsgBox(mErrorString, MsgBoxStyle.Information, m_caption)
                Exit Sub

            End If


            Dim iUID As New UIDClass
            iUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            Dim arctoolboxexten As IArcToolboxExtension
            Dim gptool As IGPTool
            Dim gpHelper As IGPToolCommandHelper2
            Dim iArray_gp As IArray
            Dim lcList As List(Of String)
            Dim lcfieldsstr As String

            arctoolboxexten = m_application.FindExtensionByCLSID(iUID)

            Dim m_Toolbox As IArcToolbox
            m_Toolbox = arctoolboxexten.ArcToolbox 'get the main ArcToolbox from the extension

            ' A lookup failure is swallowed and leaves gptool as Nothing, which the next check
            ' reports as a missing tool.
            Try

                gptool = m_Toolbox.GetToolbyNameString("FillSinks_archydro")
            Catch ex As Exception
            End Try

            If gptool Is Nothing Then
                MsgBox("FillSinks tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Exit Sub
            End If

            gpHelper = New GPToolCommandHelper
            gpHelper.SetTool(gptool)
            lcList = New List(Of String)

            ' These become the tool's initial parameter values in this order; the same list later
            ' names the layer entries to copy.
            lcList.Add("DEM")
            lcList.Add("HydroDEM")
            lcList.Add("DerangedPoly")

            iArray_gp = New ArrayClass
            For Each lcfieldsstr In lcList
                iArray_gp.Add(lcfieldsstr)
            Next
            ' The seeded values are validated before the dialog opens.
            gptool.Validate(iArray_gp, False, Nothing)

            Dim bool As Boolean = True
            ' InvokeModal sets bool from the dialog result; the configuration steps run only when
            ' it comes back True.
            gpHelper.InvokeModal(m_application.hWnd, iArray_gp, bool, Nothing)
            If bool = True Then
                Dim confignodename As String
                Dim tagname As String
                Dim mMap As IMap
                Dim hydroDEMLayer As ApLayer
                Dim layerTagNodeName As String

                ' BrinoDor.xml is reloaded before its configuration node name is read.
                ApConfig.initConfig("BrinoDor.xml", False)
                confignodename = ApConfig.ConfigNodeName("BrinoDor.xml")

                If confignodename = "" Then
                    ' When BrinoDor.xml names no configuration node, GeoHMSConfig is used.
                    confignodename = "GeoHMSConfig"
                End If

                mMap = pApProgMgr.pMap()
                If Not mMap Is Nothing Then
                    tagname = mMap.Name
                    tagname = pApProgMgr.GetXMLMapName(tagname)

                    ' The path runs through the root, the hydro configuration node, the map views,
                    ' the map view whose TagName is this map's XML name, and then its layers node.
                    layerTagNodeName = K_RootNodeName & "/" _
                                           & HMSConfig.C_HydroConfigNodeName & "/" _
                                             & K_MapViews & "/" & K_MapView _
                                               & "[@TagName='" & tagname _
                                                & "']/" & K_LayersNode

                    Dim hydrodemnode As XmlNode
                    Dim layerNodeName As String
                    Dim rawDEMNode As XmlNode
                    Dim apRawDEMLayer As ApLayer
                    Dim tagnodeParent As XmlNode
                    'Add the HydroDEM node
                    layerNodeName = layerTagNodeName & "/" & K_LayerNode & "[@TagName='HydroDEM']"
                    hydroDEMLayer = pApProgMgr.GetApLayerByTagName("HydroDEM", , layerNodeName)
                    ' A missing HydroDEM layer raises an exception here that the outer handler
                    ' reports; otherwise its parent node is where a new RawDEM entry goes.
                    hydrodemnode = hydroDEMLayer.XMLNode
                    tagnodeParent = hydrodemnode.ParentNode

                    'Add RawDEM Node

                    layerNodeName = layerTagNodeName & "/" & K_LayerNode & "[@TagName='RawDEM']"
                    rawDEMNode = pApProgMgr.XMLMgr.GetNodeByName _
                                (layerNodeName, pApProgMgr.XMLInMXD)

                    ' RawDEM is created only when absent: a clone of HydroDEM with a new tag and
                    ' description is written under the same parent and its tag joins the copy
                    ' list; when it already exists, the list keeps three tags.
                    If rawDEMNode Is Nothing Then
                        apRawDEMLayer = hydroDEMLayer.Clone
                        apRawDEMLayer.TagName = "RawDEM"
                        apRawDEMLayer.Desc = "Raw DEM"
                        rawDEMNode = apRawDEMLayer.ToXMLNode _
                                    (pApProgMgr.XMLInMXD, tagnodeParent, 7)
                        lcList.Add("RawDEM")
                    End If

                    ' Copies the listed layer entries for this map from the hydro configuration
                    ' node to the resolved configuration node.
                    HMSConfig.CopyApLayerConfigNodes(lcList, tagname, HMSConfig.C_HydroConfigNodeName, _
                                       confignodename, True)
                End If

            End If


        Catch E As Exception
            ' ToString shows the exception type, message and stack trace.
            MsgBox(E.ToString)
        End Try


    End Sub

End Class
