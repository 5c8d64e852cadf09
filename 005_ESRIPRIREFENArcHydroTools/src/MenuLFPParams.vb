' Defines the small "Flow Path Parameters" ArcMap menu, registered as a COM class in the ArcMap
' command bars category. It holds two commands with no separator between them. MenuWshProcessing
' adds this menu by its ProgID, so it appears there as a submenu.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ControlChars
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses

<ComClass(MenuLFPParams.ClassId, MenuLFPParams.InterfaceId, MenuLFPParams.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.MenuLFPParams")> _
Public NotInheritable Class MenuLFPParams
    Inherits BaseMenu

#Region "COM GUIDs"
    ''' <summary>
    ''' ComClass makes ClassId the type GUID, which the registry key below is built from.
    ''' </summary>
    Public Const ClassId As String = "f06f4616-2d94-4b6e-8ef8-9d27fba5dedd"
    Public Const InterfaceId As String = "35117cf9-f79b-4bad-b147-dd0d99f949ab"
    Public Const EventsId As String = "97fb9362-4f0b-4353-ae72-1f74651d9ec6"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration and stays hidden from COM callers.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' For GUID g this yields HKEY_CLASSES_ROOT\CLSID\{g}, the key added to the command bars
        ' category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds the same key as registration so the entry is removed cleanly.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' There is no BeginGroup, so both items sit in one group; each string must match a registered
    ''' command's ProgId.
    ''' </summary>
    Public Sub New()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdFlowPathParametersfrom2DLine")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdFlowPathParametersfrom3Dline")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Flow Path Parameters"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "MenuLFPParams"
        End Get
    End Property

End Class
