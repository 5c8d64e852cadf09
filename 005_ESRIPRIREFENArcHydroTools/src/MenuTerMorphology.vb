' Defines the Terrain Morphology menu for ArcMap and registers it as a COM command bar so it can
' be placed in the interface. The constructor fills it with five command ProgIDs: a data
' management item, a separator, then four drainage commands. Each entry refers to a command class
' only by its ProgID string. Caption supplies the displayed title and Name the fixed identifier.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses

<ComClass(MenuTerMorphology.ClassId, MenuTerMorphology.InterfaceId, MenuTerMorphology.EventsId), _
    ProgId("ESRI.PRIREFEN.ArcHydroTools.MenuTerMorphology")> _
Public NotInheritable Class MenuTerMorphology
    Inherits BaseMenu

#Region "COM GUIDs"
    Public Const ClassId As String = "db1a4661-f7a6-4954-b8dd-836140fd9815"
    Public Const InterfaceId As String = "5fb0823c-b9ae-4536-adbb-fdb28409b896"
    Public Const EventsId As String = "90b95274-0916-4862-8366-54a7dc581547"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Registers the braced CLSID key under MxCommandBars, which lists the class as a menu
        ' rather than as a command.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)
        'Add any ArcGIS Category registrations here
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)
        'Add any ArcGIS Category unregistrations here

    End Sub

#End Region
    Public Sub New()


        ' Items appear in the order added; BeginGroup places a separator before the next item,
        ' splitting data management from the drainage commands.
        AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDataMgmtTerMorphology")
        BeginGroup() 'Separator
        AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDrainageAreaCharacterization")
        AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDrainageBoundaryDefinition")
        AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDrainageBoundaryCharacterization")
        AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDrainageConnectivityCharacterization")
    End Sub
    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Terrain Morphology"
        End Get
    End Property
    Public Overrides ReadOnly Property Name() As String
        Get
            ' Fixed identifier, independent of the displayed Caption.
            Return "MenuTerMorphology"
        End Get
    End Property
End Class
