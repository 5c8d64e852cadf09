' Builds a COM-visible ArcMap menu holding three outlet-storage commands, with no separators
' between them. COM registration calls the shared functions, which register or unregister the
' class's CLSID key in the MxCommandBars category. The constants supply the COM identity that the
' ComClass attribute uses.
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework


<ComClass(MenuStoreAreaOutlets.ClassId, MenuStoreAreaOutlets.InterfaceId, MenuStoreAreaOutlets.EventsId), ProgId("ESRI.PRIREFEN.ArcHydroTools.MenuStoreAreaOutlets")> _
Public NotInheritable Class MenuStoreAreaOutlets
    Inherits BaseMenu


#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)

        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)

        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The GUID is placed in literal braces to form the CLSID key path.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Removes the same key path that registration added.
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region

#Region "Class Definitions"
    ''' <summary>
    ''' New values would make this a different COM class that needs registering again.
    ''' </summary>
    Public Const ClassId As String = "9f12c593-53e8-4d21-900c-12f39106629d"
    Public Const InterfaceId As String = "9626cb84-2f6d-4f53-b070-7f46c846a357"
    Public Const EventsId As String = "516dc5bf-d01b-4cac-b7b3-9b6f28627bfb"

    Public Sub New()
        MyBase.New()

        ' Commands are listed by ProgId in display order: junction intersect, drainage point
        ' proximity, then next downstream area.
        Me.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdStoreAreaOutletsByJunctionIntersect")
        Me.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdStoreAreaOutletsByDrainagePointProximity")
        Me.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdStoreAreaOutletsByNextDownstreamArea")

    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Store Area Outlets"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            ' Unlike the caption, this is the identifier used to refer to the menu.
            Return "MenuStoreAreaOutlets"
        End Get
    End Property

#End Region

End Class
