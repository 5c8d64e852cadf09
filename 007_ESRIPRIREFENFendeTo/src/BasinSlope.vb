Option Strict Off
Option Explicit On
Imports System
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
''' <summary>
''' The ProgId is fixed, so it does not change if the class or namespace is renamed.
''' </summary>
<ComClass(BasinSlope.ClassId, BasinSlope.InterfaceId, BasinSlope.EventsId), _
    ProgId("ESRI.PRIREFEN.FendeTo.BasinSlope")> _
Public NotInheritable Class BasinSlope
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "FEFBA47F-CB8B-4B70-856D-CC71F23328B8"
    Public Const InterfaceId As String = "2A1A7583-F570-4925-B13B-721CEA3C8C34"
    Public Const EventsId As String = "673D5D0B-3249-49A8-8100-923AC0AD943E"
#End Region

    Private m_application As IApplication

#Region "ESRI Component Category Registrar generated code"

    '''<summary>
    ''' Required method for ESRI Component Category registration - 
    ''' Do not modify the contents of this method with the code editor.
    '''</summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        'Required for ESRI Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    '''<summary>
    ''' Required method for ESRI Component Category unregistration - 
    ''' Do not modify the contents of this method with the code editor.
    '''</summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        'Required for ESRI Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ESRI Component Category registration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal, giving a key such as
        ' HKEY_CLASSES_ROOT\CLSID\{FEFBA47F-...}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Required method for ESRI Component Category unregistration - 
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    Public Sub New()
        MyBase.New()
        m_category = "GARNEMEX-GeoHMS" 'localizable string
        m_caption = "Basin Slope" 'localizable string
        m_message = m_caption 'localizable string
        m_toolTip = m_caption 'localizable string
        ' Yields "GARNEMEX-GeoHMS_Basin Slope", which has to be unique among the registered commands.
        m_name = m_category & "_" & m_caption 'unique string
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With no hook, m_application stays Nothing, and OnClick then fails inside its Try and
        ' shows the exception.
        If Not hook Is Nothing Then
            m_application = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                ' The command is enabled only when hosted in ArcMap.
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try

            Dim pItem As ESRI.ArcGIS.esriSystem.UID
            pItem = New ESRI.ArcGIS.esriSystem.UID
            pItem.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            Dim pExtension As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension
            pExtension = m_application.FindExtensionByCLSID(pItem)

            Dim pToolBox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox
            pToolBox = pExtension.ArcToolbox
            ' to run the tool, call IArcToolbox.GetToolByName 
            ' Note this is a read only interface
            Dim pTool As ESRI.ArcGIS.Geoprocessing.IGPTool

            ' A failed lookup is swallowed here, so the Nothing check below covers both a missing
            ' tool and a lookup error.
            Try
                pTool = pToolBox.GetToolbyNameString("BasinSlope_geohms")
            Catch ex As Exception

            End Try
            If pTool Is Nothing Then
                MsgBox("BasinSlope tool not found. Please add GeoHMS Tools to the toolbox and try again!")
                Exit Sub
            End If

            Dim pCmdHelper As ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelper()
            pCmdHelper.SetTool(pTool)

            ' Opens the tool's dialog; the tool itself runs from that dialog.
            pCmdHelper.Invoke(Nothing)

        Catch ex As Exception
            ' Shows the full exception text, including the stack trace, rather than only the
            ' message.
            MsgBox(ex.ToString)
        End Try
    End Sub


End Class
