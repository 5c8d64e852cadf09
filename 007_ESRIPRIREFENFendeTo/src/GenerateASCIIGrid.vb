Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' The Guid here must equal ClassId, because registration builds the registry key from
''' registerType.GUID.
''' </summary>
<ComClass(GenerateASCIIGrid.ClassId, GenerateASCIIGrid.InterfaceId, GenerateASCIIGrid.EventsId)> _
<ProgId("ESRI.PRIREFEN.FendeTo.GenerateASCIIGrid")> _
Public NotInheritable Class GenerateASCIIGrid
    Inherits BaseCommand

    Private m_application As IApplication

#Region "COM GUIDs"
    Public Const ClassId As String = "F3086C84-EA8D-4B92-9B83-2B1076FA52C8"
    Public Const InterfaceId As String = "FA4AA807-1446-4B5F-875B-6971CFA6A9A7"
    Public Const EventsId As String = "79DE8841-88D6-4C35-859D-86C7D4912A06"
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
        ' Doubled braces are literal, so this yields e.g.
        ' "HKEY_CLASSES_ROOT\CLSID\{F3086C84-EA8D-4B92-9B83-2B1076FA52C8}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", _
                                  registerType.GUID)

        ' Listing the class under the ArcMap commands category lets it be placed on a toolbar.
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", _
                                  registerType.GUID)

        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

    'This sub is called when ArcMap inserts the command into a toolbar.
    Public Overrides Sub OnCreate(ByVal hook As Object)


        ' OnClick reads m_application, so it depends on this having run with a real hook.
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
        m_caption = "Generate ASCII Grid" 'localizable text
        m_message = m_caption 'localizable text
        m_toolTip = m_caption 'localizable text
        ' Gives "GARNEMEX-GeoHMS_Generate ASCII Grid", which must stay unique among commands.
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
            ' ProgID of the ArcToolbox extension, through which the loaded toolboxes are reached.
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            pArcToolboxExt = m_application.FindExtensionByCLSID(pUID)
            pArcToolboxMgmt = pArcToolboxExt.ArcToolbox

            Try
                ' Tool names take the form name_alias, here with the geohms toolbox alias.
                pTool = pArcToolboxMgmt.GetToolbyNameString("GenerateASCIIGrid_geohms")
            Catch ex As Exception
                ' if geohms tool box not in Arc toolbox, add it prompt to the user and exit
            End Try

            ' Covers both a lookup that threw and one that returned nothing, since pTool stays
            ' Nothing either way.
            If pTool Is Nothing Then
                MsgBox("GenerateASCIIGrid tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Return
            End If

            pGPToolHelper = New GPToolCommandHelper
            pGPToolHelper.SetTool(pTool)
            pGPToolHelper.Invoke(Nothing)
        Catch ex As Exception
            ' Shows the full exception text, stack included, instead of letting it reach ArcMap.
            MsgBox(ex.ToString)
        End Try

    End Sub

End Class
