' Adds an ArcMap command that lets the user pick existing feature classes for the layer set tagged
' DataMgmtDEMManip, using the same lookup as the other data management commands. Before the
' lookup, OnClick stops if the framework check fails or if the document-saved check returns False.
' It loads the configuration with initConfig and, if the file is still not loaded, with init. The
' configured ApLayers node then goes to ApConfigAHT.FindApLayersDataMgr, and the return code
' decides whether the click ends quietly or with a message.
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
<Guid("f8312b04-c1ec-4344-b850-df14b1fc28f4"), _
ClassInterface(ClassInterfaceType.None), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdDataMgmtDEMManip")> _
Public Class CmdDataMgmtDEMManip
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    Public Const ClassId As String = "f8312b04-c1ec-4344-b850-df14b1fc28f4"
    Public Const InterfaceId As String = "422b116d-fb33-4688-81ad-e2014dae6ec7"
    Public Const EventsId As String = "96c7ef17-ec9b-4dbe-8b46-8e65099c68a7"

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
    ''' Set in OnCreate; OnClick passes it to the framework check, the document-saved check and
    ''' init.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Data Management DEM Manipulation"
            m_message = "Specify existing feature classes to be used in analyses"
            m_toolTip = "Specify existing feature classes to be used in analyses"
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
        ' Exits at once when ApFrameworkLoaded reports False, before any configuration or document
        ' work.
        If ApConfig.ApFrameworkLoaded(m_application, False, MyBase.GetType.Name) = False Then Exit Sub
        If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
            ' This first attempt uses initConfig with the Ap prefix and the current debug level;
            ' init on the lines below runs only if the file is still not loaded afterwards.
            ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfig.ProgDebugLevel, "")
        End If
        ' Exits when IsDocumentSaved returns False, so no layer selection happens in that case.
        If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) = False Then Exit Sub
        If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
            ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
        End If

        ' Logs only if the commands bit is set in the debug level flags.
        If (ApConfig.ProgDebugLevel And eDebugLevel.eDebugLevelCommands) = eDebugLevel.eDebugLevelCommands Then
            ApConfig.Write2Log(MyBase.GetType.ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
        End If

        Dim sMsg As String = ""
        Dim pApLayers As New ApLayers

        Try
            ' Selects the ApLayers element whose TagName attribute is DataMgmtDEMManip; a Nothing
            ' result leads to the message in the Else branch.
            Dim pXmlNodeParent As XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "DataMgmtCommon", "ApLayers[@TagName='DataMgmtDEMManip']", "", "")
            If Not pXmlNodeParent Is Nothing Then
                Dim iReturn As Integer
                iReturn = ApConfigAHT.FindApLayersDataMgr(pXmlNodeParent, ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, "Data Management", ApConfig.getExePath & ApConfigAHT.helpFileName, m_caption, 1, 0, 1, 5, 100, 110, 0.75, 1, Nothing)
                ' Return code 1 ends the click quietly, other positive codes such as 2 show sMsg,
                ' and zero or less lets the method end with no message.
                If iReturn > 0 Then
                    If iReturn <> 1 Then
                        MsgBox(sMsg)
                    End If
                    Return
                End If
            Else
                MsgBox("Node: DataMgmtCommon/ApLayers[@TagName='DataMgmtDEMManip'] does not exist in the DataMgmtCommon function configuration under " & ApConfig.ConfigNodeName("ArcHydroTools.xml") & " node.")
                Return
            End If
        Catch ex As Exception
            ' Shows the class name with the full exception text, including the stack trace.
            MsgBox(MyBase.GetType.Name & ":" & ex.ToString)
        End Try
    End Sub

End Class
