' Defines a COM-visible toolbar class that groups three profile tools, identified by their
' ProgIDs. When the assembly is registered or unregistered for COM, the shared functions add or
' remove the class GUID in the MxCommandBars component category. The constructor lists the tools,
' and Caption and Name supply the toolbar's title and identifier.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports System.Runtime.InteropServices

''' <summary>
''' The three GUID constants feed ComClass, so changing any of them gives the class a new COM
''' identity.
''' </summary>
<ComClass(ApToolbarProfilor.ClassId, ApToolbarProfilor.InterfaceId, ApToolbarProfilor.EventsId)> _
<ProgId("ESRI.PRIREFEN.ApProfilorAH.ApToolbarProfilorAH")> _
Public NotInheritable Class ApToolbarProfilor
    Inherits BaseToolbar

#Region "COM GUIDs"
    Public Const ClassId As String = "5f289eee-08a2-4c6a-b2c3-fab792b5e248"
    Public Const InterfaceId As String = "396acd56-5602-44fc-9c88-bde0b162f479"
    Public Const EventsId As String = "95fe5616-72d3-41fb-b132-0016c5dd4efd"
#End Region

#Region "Class Factory Component Category Registration function"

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
        ' Doubled braces escape to literal braces, so the key ends in CLSID\{5f289eee-…}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region

    Public Sub New()
        MyBase.New()

        ' Each string must match a registered command's ProgID, and the call order sets the button
        ' order.
        AddItem("ESRI.PRIREFEN.ApProfilorAH.ApToolLineProfile")
        AddItem("ESRI.PRIREFEN.ApProfilorAH.ApProfileFreeHand")
        AddItem("ESRI.PRIREFEN.ApProfilorAH.ApToolLineProfileS")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "AH Profile Toolset"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ESRI.PRIREFEN.ApProfilorAH.ApToolbarProfilor"
        End Get
    End Property

End Class
