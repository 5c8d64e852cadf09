' An ArcMap command that, when clicked, finds the program-work manager extension and reads the
' CONTROLLAYERS layer list configured for the data management project view. It marks every listed
' layer as an optional input and passes the list to HMSConfig.FindLayers with this command's
' caption. OnCreate must run first: it stores the application hook, loads the configuration and
' resolves the help topic. OnClick depends on the stored hook. Errors go to a message box, except
' one whose message is "20000".
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ApFramework

Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.IO

<ComClass(LayerSetup.ClassId, LayerSetup.InterfaceId, LayerSetup.EventsId)> _
Public Class LayerSetup
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' These fixed GUIDs identify the class, its interface and its events to COM.
    ''' </summary>
    Public Const ClassId As String = "AFEC9149-4B17-4B93-99C4-9FD4A4D75E98"
    Public Const InterfaceId As String = "68A08342-23BC-49BF-A401-452D1B463484"
    Public Const EventsId As String = "82EA32F5-1362-4705-B48E-2D44E2174777"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen

    ''' <summary>
    ''' Runs once when the command is created. The configuration must load here, before the help
    ''' topic lookup reads from it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        m_bitmap = Nothing
        m_category = HMSConfig.ToolsCategory
        m_caption = "Data Management"
        m_message = "Data Management Project View"
        m_name = m_category & "_" & m_caption   'localizable text
        m_toolTip = m_caption     'localizable text
        'These config files include assignment of menu/toobar names to resource strings
        ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = ApConfigWork.apProgMgr.GetFunctionParam(HMSConfig.HMSConfigNodeName, "DataManagementProjectView", ApConfigWork.apProgMgr.GetResString(ApConfigWork.ApKeyConstants.apKey_Function), "", "")
        ' Falls back to the message text when no topic is configured, so an empty lookup gives
        ' "Data Management Project View".
        m_helpTopic = CStr(IIf(m_helpTopic = "", m_message, m_helpTopic))

    End Sub

    Public Overrides Sub OnClick()
        'Prepare layers for layer configuration
        Dim controlLayers As ApLayers
        Dim layer As ApLayer
        Dim tagName As String
        Dim nextElement As XmlNode
        Dim uid As New UIDClass
        Dim progWorkMgr As ApProgworkMgr

        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            uid = New UIDClass
            uid.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            ' Looks the extension up by its ProgID. If it is not loaded, the user is told and the
            ' command stops before any layer work.
            progWorkMgr = CType(m_app.FindExtensionByCLSID(uid), ApProgworkMgr)
            If progWorkMgr Is Nothing Then
                ApConfigBasic.ShowMsg("ApFramework.ApProgWorkMgr is not loaded.", MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            End If

            ' Selects the ApLayers node whose TagName attribute is CONTROLLAYERS. If there is no
            ' such node, the click does nothing further.
            nextElement = _
                progWorkMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, _
                "DataManagementProjectView", _
                "ApLayers[@TagName='CONTROLLAYERS']", "", "")
            If Not nextElement Is Nothing Then
                'Assign default values from map file.
                controlLayers = progWorkMgr.GetApLayers(nextElement, "TagName")
                ' Every configured layer is flagged as an input that may be left empty before
                ' FindLayers receives the list.
                For Each layer In controlLayers.Values
                    layer.ForInput = True
                    layer.AllowNull = True
                Next
                HMSConfig.FindLayers(controlLayers, m_caption, tagName)
            End If
        Catch ex As Exception
            ' A message equal to "20000" (case-insensitive) is swallowed silently, while any other
            ' error is shown under the command caption.
            If StrComp(ex.Message, CStr(20000), vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally

        End Try

    End Sub
End Class
