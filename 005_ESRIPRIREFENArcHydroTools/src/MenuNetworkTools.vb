' Defines the "Network Tools" ArcMap menu, a COM class registered in the ArcMap command bars
' category by the register and unregister helpers. The constructor adds its commands by ProgID in
' three separator groups: the first item alone, then two pairs.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ControlChars
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses

<ComClass(MenuNetworkTools.ClassId, MenuNetworkTools.InterfaceId, MenuNetworkTools.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.MenuNetworkTools")> _
Public NotInheritable Class MenuNetworkTools
    Inherits BaseMenu

#Region "COM GUIDs"
    ''' <summary>
    ''' Through ComClass, ClassId becomes the CLSID that the registration key is built from, so it
    ''' must stay fixed across builds.
    ''' </summary>
    Public Const ClassId As String = "e5a06ba0-ab05-4f8c-9bd9-c4fe1c1db5f1"
    Public Const InterfaceId As String = "925afacd-6b63-4f63-85e3-dd68de760d01"
    Public Const EventsId As String = "bde6cc27-9e67-45d0-ae0e-1a2e23edcff7"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called when the assembly is registered for COM; not itself exposed to COM.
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
        ' The escaped braces wrap the GUID, e.g. HKEY_CLASSES_ROOT\CLSID\{g}, and that key joins
        ' the command bars category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Uses the same key form so unregistration matches registration.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Sub New()
        ' The ProgIDs must match the registered commands; each BeginGroup separates the items
        ' added after it from those before it.
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDataMgmtNet")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdHydroNetworkGeneration")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdNodeLinkSchemaGeneration")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdStoreFlowDirection")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdSetFlowDirection")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Network Tools"
        End Get
    End Property

    ''' <summary>
    ''' Menu identifier, returned as a literal that matches the class name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "MenuNetworkTools"
        End Get
    End Property

End Class
