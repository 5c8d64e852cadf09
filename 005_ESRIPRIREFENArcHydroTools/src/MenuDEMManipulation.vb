' Defines the "DEM Manipulation" ArcMap menu as a COM class and registers it in the ArcMap command
' bars category through the registration pair below. The constructor lists its commands by ProgID
' and divides them into separator groups. MenuTerPreProcessing adds this menu by ProgID, so it
' also appears as a submenu there.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ControlChars
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses

<ComClass(MenuDEMManipulation.ClassId, MenuDEMManipulation.InterfaceId, MenuDEMManipulation.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.MenuDEMManipulation")> _
Public NotInheritable Class MenuDEMManipulation
    Inherits BaseMenu

#Region "COM GUIDs"
    ''' <summary>
    ''' ClassId becomes the type GUID through ComClass and keys the registry entry; changing it
    ''' after registration leaves the old key in place.
    ''' </summary>
    Public Const ClassId As String = "e93eb30f-be40-403b-a676-271a9a25dc7a"
    Public Const InterfaceId As String = "19dfcc36-080b-4390-be5a-c08d024037da"
    Public Const EventsId As String = "683ddcca-51a5-41d2-90b0-dfcc36cca98e"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration of the assembly and hidden from COM by ComVisible(False).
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
        ' With GUID g, the escaped braces give HKEY_CLASSES_ROOT\CLSID\{g}, which is registered as
        ' an ArcMap command bar.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Removes the key built the same way at registration.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Sub New()
        ' ProgIDs must match the ProgId attributes of the target commands; each BeginGroup draws a
        ' separator before the next item.
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDataMgmtDEMManip")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdCreateDrainageLineStructures")

        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdCreateSinkStructures")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdLevelDEM")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDEMReconditioning")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdAssignStreamSlope")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdBurnStreamSlope")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdBuildWalls")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdSinkPreScreening")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdSinkEvaluation")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdDepressionEvaluation")
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdSinkSelection")
        MyBase.BeginGroup()
        MyBase.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdFillSinks")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "DEM Manipulation"
        End Get
    End Property

    ''' <summary>
    ''' Identifier ArcMap uses for the menu; it must stay as it is for the ProgID
    ''' MenuTerPreProcessing adds.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "MenuDEMManipulation"
        End Get
    End Property

End Class
