' An ArcMap command for terrain morphology data management. The COM registration hooks list it
' among the ArcMap commands. OnCreate stores the hook, turns the command on only inside ArcMap,
' and loads the ArcHydroTools.xml configuration. OnClick makes sure that configuration is loaded
' and can write a log line. It then looks up the ApLayers parameter node tagged
' DataMgmtTerrainMorphology and hands it to FindApLayersDataMgr, which fills pMsg. A message box
' appears when that call returns an error code, when the node is missing, or when an exception is
' raised.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports System
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ApConfig = ESRI.PRIREFEN.ArcHydroTools.ApConfigAHT
Imports System.Xml

<Guid("b3eabc6f-02f4-4da1-90ea-3243c83b1b1b"), _
ClassInterface(ClassInterfaceType.None), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdDataMgmtTerMorphology")> _
Public Class CmdDataMgmtTerMorphology
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration calls this so the command's class is listed in the ArcMap commands
    ''' category; UnregisterFunction reverses it.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)

        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)

        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes, so a GUID g becomes HKEY_CLASSES_ROOT\CLSID\{g},
        ' the key MxCommands registers under the category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)

        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)

        MxCommands.Unregister(regKey)
    End Sub

#End Region
    ''' <summary>
    ''' ClassId repeats the Guid attribute on the class, so the two must be changed together.
    ''' </summary>
    Public Const ClassId As String = "b3eabc6f-02f4-4da1-90ea-3243c83b1b1b"
    Public Const InterfaceId As String = "14f5d282-4ff0-4720-b369-1b72af8477fd"
    Public Const EventsId As String = "d73255e4-429c-49d3-b6b2-e19ff9da8902"

    ''' <summary>
    ''' Set from the hook in OnCreate and passed to the configuration init in OnClick; it stays
    ''' Nothing if OnCreate received no hook.
    ''' </summary>
    Private m_application As IApplication
    Public Sub New()
        MyBase.New()
        Try
            MyBase.m_category = "Arc Hydro Tools" 'localizable text
            MyBase.m_caption = "Data Management Terrain Morphology" 'localizable text
            MyBase.m_message = "Data Management Terrain Morphology" 'localizable text
            MyBase.m_toolTip = "Data Management Terrain Morphology"  'localizable text
            MyBase.m_name = Me.GetType.Name   'unique id, non-localizable (e.g. "BasinChangeManager_SomeNiceCommand")
        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Whether the command is enabled is decided once here: only an IMxApplication hook enables it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook
            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
            If m_enabled = True Then
                ' The XMLLoaded check avoids initialising the same configuration file twice, for
                ' example when another command has already loaded it.
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If
        End If
    End Sub
    Public Overrides Sub OnClick()

        ' OnCreate only initialises when the command is enabled, so the load is checked again here
        ' before the configuration is used; the Boolean result is not acted on.
        If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
            Dim isInitOK As Boolean
            isInitOK = ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")

        End If
        ' ProgDebugLevel is a bit mask, so the And isolates the WriteLog flag and the log line is
        ' written only when that bit is set.
        If (ApConfigBasic.ProgDebugLevel And uProgDebugLevels.WriteLog) = uProgDebugLevels.WriteLog Then
            Call ApConfig.Write2Log(Me.GetType.ToString & " first time checking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
        End If
        Dim pMsg As String = ""
        Dim iret As Integer
        Dim pFunctionParamNode As XmlNode
        Dim pAHTLayers As ApLayers 'OBJECT represents AHT drain conmanager layers
        pAHTLayers = New ApLayers
        Try
            'get the Function Parameter node from ApConfigWork.apProgMgr.GetFunctionParamNode
            pFunctionParamNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "DataMgmtCommon", "ApLayers[@TagName='DataMgmtTerrainMorphology']", "", "")
            If Not pFunctionParamNode Is Nothing Then
                iret = ApConfigAHT.FindApLayersDataMgr(pFunctionParamNode, ApConfig.ConfigNodeName("ArcHydroTools.xml"), pMsg, "Data Management", ApConfig.getExePath & ApConfigAHT.helpFileName, m_caption, 1, 0, 2, 5, 110, 110, 0.75, 1, Nothing)
                ' Only a positive code other than 1 shows pMsg, so results 0 and 1 finish without
                ' a message.
                If iret > 0 And iret <> 1 Then
                    MsgBox(pMsg)
                End If
            Else
                MsgBox("Node: DataMgmtCommon/ApLayers[@TagName='DataMgmtTerrainMorphology'] does not exist in the DataMgmtCommon function configuration under " & ApConfig.ConfigNodeName("ArcHydroTools.xml") & " node.")
            End If
        Catch ex As System.Exception
            ' ex.ToString is shown rather than ex.Message, so the box includes the exception type
            ' and stack trace.
            MsgBox(Me.GetType.Name & ":" & ex.ToString)
        End Try

    End Sub


End Class
