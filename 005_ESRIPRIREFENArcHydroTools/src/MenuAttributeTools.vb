' Defines the "Attribute Tools" ArcMap menu as a COM class and adds it to ArcMap's command bars
' category. RegisterFunction passes the type to ArcGISCategoryRegistration, which builds the
' type's CLSID registry key and registers it. UnregisterFunction removes the same key the same
' way. The constructor fills the menu with commands and submenus named by ProgID and divided into
' separator groups.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ControlChars
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses

<ComClass(MenuAttributeTools.ClassId, MenuAttributeTools.InterfaceId, MenuAttributeTools.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.MenuAttributeTools")> _
Public NotInheritable Class MenuAttributeTools
    Inherits BaseMenu

#Region "COM GUIDs"
    ''' <summary>
    ''' ComClass turns ClassId into the type's GUID, so this value ends up in the registry key built
    ''' below; keep all three GUIDs fixed once the menu is registered.
    ''' </summary>
    Public Const ClassId As String = "4a6900fd-70dc-444d-a2b9-aa572bd36b24"
    Public Const InterfaceId As String = "7edd889d-7182-43dc-bc67-6c3cbc379503"
    Public Const EventsId As String = "7b7d83ee-95b2-44e9-9dae-81836594a689"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, for example through regasm; ComVisible(False)
    ''' keeps this helper off the COM interface.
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
        ' Doubled braces print as literal braces, so a GUID g gives HKEY_CLASSES_ROOT\CLSID\{g},
        ' the key MxCommandBars.Register files under the ArcMap command bars category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds the same key as registration so that unregistering removes exactly what was
        ' added.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Sub New()
        ' Each string must match the ProgId of a registered command or menu; each BeginGroup puts
        ' a separator before the next item added.
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDataMgmtAttrib")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdAssignHydroID")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdGenerateFNTN")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdNextDownStreamIDSameFC")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdPopulateDrainAreaforDL")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdCalcDSLEdges")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdCalcDSLJunctions")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdFindNextDownstreamJunction")
        ' A menu's ProgID shows up as a cascading submenu instead of a single command.
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.MenuStoreAreaOutlets")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdConsolidateAttributes")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdAccumulateAttributes")
        MyBase.BeginGroup()
        ' Items from other ProgID namespaces, such as this one and the parameter and report items
        ' below, resolve only if those components are registered too.
        MyBase.AddItem("ESRI.PRIREFEN.TimeSeriesMgr.MenuTS")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.WSHPTools.CmdComputeLocalParameters")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdComputeGlobalParameters")
        MyBase.AddItem("ESRI.PRIREFEN.ImpactAnalysis.AHComputePointParameter")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdComputeLineParameter")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdComputeSubwatershedParameter")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ImpactAnalysis.AHGenerateReport")
        MyBase.AddItem("ESRI.PRIREFEN.ImpactAnalysis.AHExportData")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Attribute Tools"
        End Get
    End Property

    ''' <summary>
    ''' Internal identifier for the menu, separate from the caption the user sees.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "MenuAttributeTools"
        End Get
    End Property

End Class
