' Defines the "Terrain Preprocessing" ArcMap menu, a COM class registered in ArcMap's command bars
' category through the shared register and unregister helpers. The constructor lays out commands
' in separator groups by ProgID. It nests MenuDEMManipulation as a cascading submenu by naming its
' ProgID, so that menu must be registered for the entry to appear. Unlike the sibling menus, Name
' is taken from the runtime type.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ControlChars
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses

<ComClass(MenuTerPreProcessing.ClassId, MenuTerPreProcessing.InterfaceId, MenuTerPreProcessing.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.MenuTerPreProcessing")> _
Public NotInheritable Class MenuTerPreProcessing
    Inherits BaseMenu

#Region "COM GUIDs"
    ''' <summary>
    ''' ClassId is turned into the type GUID by ComClass and keys the registry entry, so altering it
    ''' after deployment leaves a stale key.
    ''' </summary>
    Public Const ClassId As String = "a558f90f-78ab-48da-a7e3-59bf8ff15e0c"
    Public Const InterfaceId As String = "3133bdc2-2ef9-4d41-a72c-fe87196eac84"
    Public Const EventsId As String = "471c56ce-050d-4539-9bc4-565c20a3c980"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs at COM registration time; ComVisible(False) hides it from COM clients.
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
        ' A GUID g gives HKEY_CLASSES_ROOT\CLSID\{g}, which MxCommandBars.Register adds to the
        ' category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Same key form as registration, so the right entry is removed.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Sub New()
        ' Each string must equal a registered ProgId; each BeginGroup starts a separator before
        ' the next added item.
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDataMgmtTerrain")
        MyBase.BeginGroup()
        ' Adds the DEM Manipulation menu as a submenu through its ProgID.
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.MenuDEMManipulation")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdFlowDirection")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdAdjustFlowDirectioninSinks")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdAdjustFlowDirectioninStreams")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdAdjustFlowDirectioninLakes")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdFlowAccumulation")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdStreamDefinition")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdStreamSegmentation")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdCombineStreamLinkandSinkLink")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdCatchmentGridDelineation")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdCatchmentPolygonProcessing")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDrainageLineProcessing")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdAdjointCatchmentProcessing")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDrainagePointProcessing")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdLongestFlowPathforCatchments")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdLongestFlowPathforAdjointCatchments")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdAccumulateShapes")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdSlope")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Terrain Preprocessing"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            ' GetType.Name gives "MenuTerPreProcessing" here and follows any rename of the class,
            ' whereas sibling menus return fixed literals.
            Return Me.GetType.Name
        End Get
    End Property

End Class
