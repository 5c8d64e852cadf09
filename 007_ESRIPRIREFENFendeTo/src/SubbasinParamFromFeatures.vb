Imports System
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoprocessingUI

<ComClass(SubbasinParamFromFeatures.ClassId, SubbasinParamFromFeatures.InterfaceId, SubbasinParamFromFeatures.EventsId), _
   ProgId("ESRI.PRIREFEN.FendeTo.SubbasinParamFromFeatures")> _
   Public NotInheritable Class SubbasinParamFromFeatures
    Inherits BaseCommand
#Region "COMRegistration"
    Public Const ClassId As String = "6afc1fe3-a17f-431d-8f48-804ccbe5e1fe"
    Public Const InterfaceId As String = "10274794-6994-499a-ad8d-1c64d2dca5ae"
    Public Const EventsId As String = "c532cba0-4967-409b-a424-7402f1e49522"

    Private m_application As IApplication

    ' The logic contained in the Register function is necessary for the current version 
    ' of the COM Category utility to complete successfully (even though these methods 
    ' are not explicitly called by any code in this project).

    <ComRegisterFunction(), _
       ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), _
       ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal, so the key ends in the type's GUID wrapped in braces under
        ' HKEY_CLASSES_ROOT\CLSID.
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(sKey)
    End Sub

#End Region
    Public Sub New()
        MyBase.New()

        ' Define values for class members
        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Subbasin Parameters from Features"  'localizable text 
        m_message = m_caption
        m_toolTip = m_caption
        m_name = m_category & "_" & m_caption

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then
            m_application = CType(hook, IApplication)

            ' Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try
            Dim pGPtool As IGPTool

            ' find the tool using the ArcToolbox Extension
            Dim pUID As New UID
            Dim m_atbx As IArcToolbox
            pUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            ' get the ArcToolbox from the extension
            Dim m_arcToolboxExt As IArcToolboxExtension = CType(m_application.FindExtensionByCLSID(pUID), IArcToolboxExtension)
            ' If the extension is not found, this line throws, and the outer catch shows the
            ' exception.
            m_atbx = m_arcToolboxExt.ArcToolbox

            ' get a reference to the subbasin parameters tool 
            Try
                ' The tool is looked up by its exact name string, so the suffix must match the
                ' toolbox in use.
                pGPtool = m_atbx.GetToolbyNameString("SubbasinParametersFromFeatures_geohms")
            Catch ex As Exception
            End Try

            If pGPtool Is Nothing Then
                MsgBox("SubbasinParametersFromFeatures tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If

            ' launch the tool
            Dim pGPToolCommandHelper As ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper
            pGPToolCommandHelper = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelperClass
            pGPToolCommandHelper.SetTool(pGPtool)
            pGPToolCommandHelper.Invoke(Nothing)
        Catch ex As Exception
            ' ex.ToString shows the exception type and stack trace, not just the message.
            MsgBox(ex.ToString)
        End Try
        Return
    End Sub

End Class
