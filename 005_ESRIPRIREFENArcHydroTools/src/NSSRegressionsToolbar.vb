' Defines the "NSS Regressions" ArcMap toolbar as a COM class. It derives from BaseToolbar rather
' than BaseMenu but registers in the same command bars category through the helper pair below. Its
' constructor places a single menu item on the toolbar.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ControlChars
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses

<ComClass(NSSRegressionsToolbar.ClassId, NSSRegressionsToolbar.InterfaceId, NSSRegressionsToolbar.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.NSSRegressionsToolbar")> _
Public NotInheritable Class NSSRegressionsToolbar
    Inherits BaseToolbar

#Region "COM GUIDs"
    ''' <summary>
    ''' ComClass makes ClassId the type GUID, which the registry key is built from.
    ''' </summary>
    Public Const ClassId As String = "327f6cf4-df6b-41ee-a982-5c4001261480"
    Public Const InterfaceId As String = "23855cce-1e2c-4100-9b15-2c0d6cc4058d"
    Public Const EventsId As String = "c6dbc44b-183b-464b-ab3a-e2ea83073a21"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs at COM registration and is kept off the COM interface.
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
        ' A GUID g gives HKEY_CLASSES_ROOT\CLSID\{g}, which is registered as an ArcMap command
        ' bar.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Sub New()
        ' This menu ProgID must match a registered menu, or the toolbar has nothing to show.
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.MenuNSSMenu")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "NSS Regressions"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            ' "NSSRegressions" differs from the class name, so anything looking the toolbar up by
            ' name must use this string.
            Return "NSSRegressions"
        End Get
    End Property

End Class
