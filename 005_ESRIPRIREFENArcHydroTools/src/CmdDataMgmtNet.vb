' Adds an ArcMap command that lets the user pick existing feature classes for the layer set tagged
' DataMgmtNet. OnClick loads ArcHydroTools.xml if needed and finds the ApLayers node with that tag
' under the DataMgmtCommon function configuration. It hands that node to
' ApConfigAHT.FindApLayersDataMgr. The return code, a missing node or an exception decides which
' message, if any, the user sees. The call matches the Attrib and DEMManip commands except for
' passing 120 where they pass 100.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports System.Xml
Imports System.Runtime.InteropServices

''' <summary>
''' The object of this class is to load layers that are used by:
''' BaseMapDEM
''' DEMReconditioning
''' BaseMapH
''' DrainageNetwork
''' BaseMapSink
''' </summary>
<Guid("42d9889f-e16b-4b56-900b-936a410143ce"), _
ClassInterface(ClassInterfaceType.None), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdDataMgmtNet")> _
Public Class CmdDataMgmtNet
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "42d9889f-e16b-4b56-900b-936a410143ce"
    Public Const InterfaceId As String = "cf8a5692-517e-4d63-b232-63684383ea22"
    Public Const EventsId As String = "550ea05e-b975-4b93-a85f-9432591ee219"

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call here
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call here
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Set in OnCreate and used by OnClick when the configuration must be initialized.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Data Management Network Tools"
            m_message = "Specify existing feature classes to be used in analyses"
            m_toolTip = "Data Management Network Tools"
            m_name = MyBase.GetType.Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then Return

        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If

        If m_enabled = True Then
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        ' Loads the configuration on click in case it was not loaded during OnCreate.
        If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
            ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
        End If

        ' Logs only when the commands bit is set in the debug level mask.
        If (ApConfig.ProgDebugLevel And eDebugLevel.eDebugLevelCommands) = eDebugLevel.eDebugLevelCommands Then
            ApConfig.Write2Log(MyBase.GetType.ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
        End If

        Dim sMsg As String = ""
        Dim pApLayers As New ApLayers

        Try
            ' The predicate selects the ApLayers element whose TagName attribute is DataMgmtNet;
            ' Nothing means the entry is absent from the configuration.
            Dim pXmlNodeParent As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "DataMgmtCommon", "ApLayers[@TagName='DataMgmtNet']", "", "")
            If Not pXmlNodeParent Is Nothing Then
                Dim iReturn As Integer
                ' The arguments after the caption are positional and must stay in the order
                ' FindApLayersDataMgr expects.
                iReturn = ApConfigAHT.FindApLayersDataMgr(pXmlNodeParent, ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, "Data Management", ApConfig.getExePath & ApConfigAHT.helpFileName, m_caption, 1, 0, 1, 5, 120, 110, 0.75, 1, Nothing)
                ' Code 1 ends the click quietly, any other positive code, for example 3, shows
                ' sMsg, and zero or below ends the method without a message.
                If iReturn > 0 Then
                    If iReturn <> 1 Then
                        MsgBox(sMsg)
                    End If
                    Return
                End If
            Else
                MsgBox("Node: DataMgmtCommon/ApLayers[@TagName='DataMgmtNet'] does not exist in the DataMgmtCommon function configuration under " & ApConfig.ConfigNodeName("ArcHydroTools.xml") & " node.")
                Return
            End If
        Catch ex As Exception
            ' Reports the class name plus the full exception text with its stack trace.
            MsgBox(MyBase.GetType.Name & ":" & ex.ToString)
        End Try

    End Sub

End Class
