' Adds an ArcMap command for Data Management Terrain Preprocessing whose work is a single call to
' ApConfigAHT.FindApLayersDataMgr. A click makes sure ArcHydroTools.xml is loaded, then looks
' under the DataMgmtCommon function of that configuration for the ApLayers node tagged
' DataMgmtTerrain. It passes that node to FindApLayersDataMgr along with the help file path and
' caption. The command itself runs no geoprocessing, and registration lists it among ArcMap
' commands.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ApHydro = ESRI.PRIREFEN.ApHydro
Imports ApConfig = ESRI.PRIREFEN.ApFramework.ApConfig
Imports ArcHydroOp = ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ArcHydroHelper = ESRI.PRIREFEN.ApHydro.ArcHydroHelper
Imports WT = ESRI.PRIREFEN.WshpTools.WshpToolsOp
Imports WTHelper = ESRI.PRIREFEN.WshpTools.WshpToolsHelper
Imports ApFx = ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SystemUI
'''<summary>
'''Data Management Terrain Preprocessing command class
'''</summary>

<ComClass(CmdDataMgmtTerrain.ClassId, CmdDataMgmtTerrain.InterfaceId, CmdDataMgmtTerrain.EventsId), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdDataMgmtTerrain")> _
Public Class CmdDataMgmtTerrain
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' The ComClass attribute takes these GUIDs as the command's COM identity; changing one makes a
    ''' new COM class that needs registering again.
    ''' </summary>
    Public Const ClassId As String = "61b43162-c608-4d4f-be4c-4a1f7252aee6"
    Public Const InterfaceId As String = "e8ea513c-ef38-42ab-b789-dd8c561cd10e"
    Public Const EventsId As String = "ea9812ad-9989-49fb-b97a-be72c52d44f3"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Literal braces come from the doubled braces, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{61b43162-c608-4d4f-be4c-4a1f7252aee6} for this class.
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(sKey)
    End Sub
#End Region
    ''' <summary>
    ''' Assigned only in OnCreate and left Nothing if the hook was Nothing; OnClick hands it to the
    ''' configuration init unchecked.
    ''' </summary>
    Private m_application As IApplication
    Public Sub New()

        MyBase.New()

        Try
            ' A fixed category string groups the command under Arc Hydro Tools whatever the
            ' assembly is named.
            MyBase.m_category = "Arc Hydro Tools" 'localizable text 
            MyBase.m_caption = "Data Management Terrain Preprocessing" 'localizable text 
            MyBase.m_message = "Data Management Terrain Preprocessing" 'localizable text 
            MyBase.m_toolTip = "Data Management Terrain Preprocessing" 'localizable text 
            MyBase.m_name = MyBase.GetType.Name

        Catch ex As Exception
            ' Errors while setting captions are only traced, so the object is still created.
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' A missing hook leaves both m_application and m_enabled untouched.
        If hook Is Nothing Then Exit Sub
        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If

        ' The configuration is initialized only if no earlier command has loaded
        ' ArcHydroTools.xml.
        If m_enabled Then
            'initialize the configuration
            If ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If

    End Sub

    Public Overrides Sub OnClick()

        ' This guard and the log line sit outside the Try below, so an exception from them is not
        ' shown by this method's message box.
        If ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
            ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
        End If

        ' Logs only when bit value 2 is set in ProgDebugLevel, e.g. level 2 or 3, not level 1 or
        ' 4.
        If (ApFx.ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApHydro.ApConfig.Write2Log(Me.GetType().ToString + " first time chking XMLFILE is loaded=" & ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
        Dim sMsg As String = "" 'error message
        'go through find layers process
        Dim pApLayers As New ApFx.ApLayers


        Try
            ' The XPath ApLayers[@TagName='DataMgmtTerrain'] picks this command's layer list from
            ' the DataMgmtCommon function parameters; other Data Management commands query the
            ' same function with their own tag.
            Dim pmxnode As Xml.XmlNode = ApFx.ApConfigWork.apProgMgr.GetFunctionParamNode(ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), "DataMgmtCommon", "ApLayers[@TagName='DataMgmtTerrain']", "", "")
            If pmxnode IsNot Nothing Then

                Dim iret As Integer
                ' FindApLayersDataMgr receives the node, the configuration node name and the help
                ' file path, and reports problems in sMsg.
                iret = ApConfigAHT.FindApLayersDataMgr(pmxnode, ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, "Data Management", ApHydro.ApConfig.getExePath & ApConfigAHT.helpFileName, m_caption, 1, 0, 2, 5, 110, 110, 0.75, 1, Nothing)
                ' Any positive code ends the command: 1 ends it silently, larger codes show sMsg,
                ' and zero or negative codes reach the end of the method.
                If iret > 0 Then
                    If iret <> 1 Then MsgBox(sMsg)
                    Exit Sub
                End If

            Else
                ' The message names the full node path and the configuration node, so the XML
                ' entry can be located.
                MsgBox("Node: DataMgmtCommon/ApLayers[@TagName='DataMgmtTerrain'] does not exist in the DataMgmtCommon function configuration under " & ApHydro.ApConfig.ConfigNodeName("ArcHydroTools.xml") & " node.")
            End If

        Catch ex As Exception
            ' ex.ToString carries the exception type and stack trace, prefixed with the class
            ' name.
            MsgBox(Me.GetType.Name & ":" & ex.ToString)
        End Try
    End Sub


End Class
