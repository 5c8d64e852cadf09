' Adds an ArcMap command that, when clicked, opens the "BasinAutoName_geohms" geoprocessing tool's
' dialog through ArcToolbox. It finds the toolbox extension in the host application, looks up the
' tool by name and passes it to a command helper that opens it. COM registration puts the class in
' the ArcMap commands category. OnCreate must store the hook application before OnClick can use
' it.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt

Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ADF

<Microsoft.VisualBasic.ComClass(BasinAutoName.ClassId, _
                                BasinAutoName.InterfaceId, _
                                BasinAutoName.EventsId), _
 ProgId("ESRI.PRIREFEN.FendeTo.BasinAutoName")> _
Public NotInheritable Class BasinAutoName
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand


#Region "Class GUIDS"

  ''' <summary>
  ''' These GUIDs fix the COM identity that ComClass gives the command. Editing them registers a
  ''' different class.
  ''' </summary>
  Public Const ClassId As String = "C324E4F0-E2A6-4CBE-B996-871EB9CD6FB9"
  Public Const InterfaceId As String = "C74BD58E-EBF8-4895-919A-ED4CF6D84FD8"
  Public Const EventsId As String = "2DF9A1FD-95D4-4181-808D-24679156F758"

#End Region

    Private m_application As ESRI.ArcGIS.Framework.IApplication

#Region "COM Registration Function"

    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string are literal braces around the type's GUID in the
        ' registry key.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        Call ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        Call ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region

    Sub New()
        MyBase.New()

    ' The category and caption together make m_name "GARNEMEX-GeoHMS_Basin Auto Name".
    m_category = "GARNEMEX-GeoHMS"
    m_caption = "Basin Auto Name"
    m_message = m_caption
    m_toolTip = m_caption
    m_name = m_category & "_" & m_caption ' localizable text

  End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' When the hook is Nothing no application is stored, so OnClick would have none to query.
        If Not hook Is Nothing Then
            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub
    Public Overrides Sub OnClick()

        Try
            Dim pUID As ESRI.ArcGIS.esriSystem.UID
            pUID = New ESRI.ArcGIS.esriSystem.UID
            ' This ProgID tells FindExtensionByCLSID to return the ArcToolbox extension.
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            Dim pArcTBExt As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension
            pArcTBExt = CType(m_application.FindExtensionByCLSID(pUID), ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension)

            Dim pArcToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox
            pArcToolbox = pArcTBExt.ArcToolbox

            Dim tool As IGPTool
            ' The lookup's exception is ignored on purpose, so a missing tool reaches the Nothing
            ' test and the user sees the short instruction.
            Try
                tool = pArcToolbox.GetToolbyNameString("BasinAutoName_geohms")
            Catch ex As Exception
            End Try
            If tool Is Nothing Then
                MsgBox("BasinAutoName tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If

            Dim pGPToolCMDHlpr As IGPToolCommandHelper
            pGPToolCMDHlpr = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelper
            ' The helper must be given the tool before Invoke opens it.
            pGPToolCMDHlpr.SetTool(tool)
            pGPToolCMDHlpr.Invoke(Nothing)
        Catch ex As Exception
            ' Failures other than a missing tool show the full exception text.
            MsgBox(ex.ToString)
        End Try
    End Sub
End Class
