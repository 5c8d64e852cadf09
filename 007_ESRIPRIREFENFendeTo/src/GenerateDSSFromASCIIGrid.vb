Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' The Guid attribute must equal ClassId, since the registry key is built from registerType.GUID.
''' </summary>
<ComClass(GenerateDSSFromASCIIGrid.ClassId, GenerateDSSFromASCIIGrid.InterfaceId, GenerateDSSFromASCIIGrid.EventsId)> _
<ProgId("ESRI.PRIREFEN.FendeTo.GenerateDSSFromASCIIGrid")> _
Public NotInheritable Class GenerateDSSFromASCIIGrid
    Inherits BaseCommand


    Private m_application As IApplication

#Region "COM GUIDs"
    Public Const ClassId = "e1492553-dcea-448c-b036-67918b881af8"
    Public Const InterfaceId = "0de7972d-c86b-4a4b-b35d-835695e681fe"
    Public Const EventsId = "d0c91973-8fc0-4fc1-a164-55c825ef026b"
#End Region

    'Use this sub to register with ArcObjects component categories
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    'Use this sub to unregister with ArcObjects component categories
    <ComVisible(False)> _
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)

        ' Doubled braces are literal, giving
        ' "HKEY_CLASSES_ROOT\CLSID\{e1492553-dcea-448c-b036-67918b881af8}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", _
                                  registerType.GUID)

        ' Registers the class in the ArcMap commands category so it can be added to a toolbar.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", _
                                  registerType.GUID)

        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

    'This sub is called when ArcMap inserts the command into a toolbar.
    Public Overrides Sub OnCreate(ByVal hook As Object)


        ' OnClick uses m_application, so it relies on this being set from a real hook.
        If Not hook Is Nothing Then
            m_application = hook
            'Disable of not ArcMap
            If TypeOf (hook) Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    Public Sub New()
        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Generate DSS from ASCII Grid" 'localizable text
        m_message = m_caption 'localizable text
        m_toolTip = m_caption 'localizable text
        ' Gives "GARNEMEX-GeoHMS_Generate DSS from ASCII Grid", which must stay unique among commands.
        m_name = m_category & "_" & m_caption 'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
    End Sub

    'This sub is called when this command is clicked.
    Public Overrides Sub OnClick()
        Try
            Dim pGPToolHelper As IGPToolCommandHelper
            Dim pArcToolboxMgmt As IArcToolbox
            Dim pTool As IGPTool
            Dim pArcToolboxExt As IArcToolboxExtension
            Dim pUID As New UID
            ' ProgID of the ArcToolbox extension, the route to the loaded toolboxes.
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            pArcToolboxExt = m_application.FindExtensionByCLSID(pUID)
            pArcToolboxMgmt = pArcToolboxExt.ArcToolbox

            Try
                ' The name is tool name plus the geohms toolbox alias.
                pTool = pArcToolboxMgmt.GetToolbyNameString("GenerateDSSFromASCIIGrid_geohms")
            Catch ex As Exception
                ' if geohms tool box not in Arc toolbox, add it prompt to the user and exit
            End Try

            ' Reached with Nothing both when the lookup threw and when it found no tool.
            If pTool Is Nothing Then
                MsgBox("GenerateDSSFromASCIIGrid tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Return
            End If

            pGPToolHelper = New GPToolCommandHelper
            pGPToolHelper.SetTool(pTool)
            pGPToolHelper.Invoke(Nothing)
        Catch ex As Exception
            ' Any failure, including a missing extension, is shown as the full exception text.
            MsgBox(ex.ToString)
        End Try

    End Sub

End Class
