' Defines the "Watershed Processing" ArcMap menu, a COM class registered in the ArcMap command
' bars category by the helper pair below. The constructor adds commands by ProgID in separator
' groups. It nests MenuLFPParams as a submenu, so that menu's two commands appear under this one.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ControlChars
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses

<ComClass(MenuWshProcessing.ClassId, MenuWshProcessing.InterfaceId, MenuWshProcessing.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.MenuWshProcessing")> _
Public NotInheritable Class MenuWshProcessing
    Inherits BaseMenu

#Region "COM GUIDs"
    ''' <summary>
    ''' ComClass uses ClassId as the type GUID, which feeds the registry key, so it must not change
    ''' once registered.
    ''' </summary>
    Public Const ClassId As String = "1293f3a0-476d-426a-977b-7850dc3f3a75"
    Public Const InterfaceId As String = "0c36bac5-dee3-48fb-aeb2-f9a6a7f778d9"
    Public Const EventsId As String = "630e734c-f61c-44e1-97bb-225efeda9fbb"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called when the assembly is registered for COM and hidden from COM itself.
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
        ' The doubled braces become literal braces: GUID g gives HKEY_CLASSES_ROOT\CLSID\{g},
        ' which is added to the command bars category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds the identical key so unregistering undoes registration.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Sub New()
        ' The first two items share one group because no BeginGroup comes between them; all
        ' strings must match registered ProgIds.
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDataMgmtWshed")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDataMgtWatershedChars")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdBatchWshDelineation")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdBatchSubWshDelineation")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdBatchGlobalDelineation")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdBatchWatershedDelineationforPolygons")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDelineatefromMultipleInletsandOutlets")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDrainageAreaCentroid")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdLongestFlowPath")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdLongestFlowPathforWatersheds")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdLongestFlowPathforSubwatersheds")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdMainFlowPath")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdConstruct3DLine")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdSmooth3DLine")
        MyBase.BeginGroup()
        ' Naming the Flow Path Parameters menu's ProgID shows it here as a cascading submenu.
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.MenuLFPParams")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdBasinLengthPoints")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdBasinLength")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Watershed Processing"
        End Get
    End Property

    ''' <summary>
    ''' Literal identifier that matches the class name.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "MenuWshProcessing"
        End Get
    End Property

End Class
