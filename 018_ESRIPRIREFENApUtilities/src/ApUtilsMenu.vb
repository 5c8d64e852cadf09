' Defines the Additional Utilities submenu, whose items are other ApUtilities commands named by
' ProgID strings. The constructor adds them in display order, with separators between groups. The
' registration functions place the menu in ArcMap's command-bars category so it can be found by
' its own ProgID.
Imports Microsoft.VisualBasic
imports System.Runtime.InteropServices
imports ESRI.ArcGIS.ADF.BaseClasses
imports ESRI.ArcGIS.ADF.CATIDs

<ComClass(ApUtilsMenu.ClassId, ApUtilsMenu.InterfaceId, ApUtilsMenu.EventsId), _
ProgId("ESRI.PRIREFEN.ApUtilities.ApUtilsMenu")> _
Public NotInheritable Class ApUtilsMenu
    Inherits BaseMenu

#Region "COM GUIDs"
    Public Const ClassId As String = "873f7938-174a-4684-8b8e-488f3cff5613"
    Public Const InterfaceId As String = "a1d4f1d2-3273-46f5-bc43-15c843a664f4"
    Public Const EventsId As String = "975394a5-e603-48ab-8c00-e5ee701fe3cc"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As [Type])
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As [Type])
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As [Type])
        ' The doubled braces give literal braces around the GUID, forming the key passed to
        ' MxCommandBars.Register to list this menu in the ArcMap command-bars category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As [Type])
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Each string must match the ProgId of a registered command, and items appear in the order
    ''' they are added. BeginGroup starts a new group, so a separator falls before ApResetTargets
    ''' and another before ApCreateIDTables.
    ''' </summary>
    Public Sub New()
        AddItem("ESRI.PRIREFEN.ApUtilities.ApFunctionConfig")
        AddItem("ESRI.PRIREFEN.ApUtilities.ApExportDataToExcel")
        BeginGroup() 'Separator
        AddItem("ESRI.PRIREFEN.ApUtilities.ApResetTargets")
        AddItem("ESRI.PRIREFEN.ApUtilities.ApSyncLayerTags")
        AddItem("ESRI.PRIREFEN.ApUtilities.ApCleanUserTemp")
        AddItem("ESRI.PRIREFEN.ApUtilities.ApTransferFieldValues")
        BeginGroup() 'Separator
        AddItem("ESRI.PRIREFEN.ApUtilities.ApCreateIDTables")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            ' Text shown where ApUtilityTools adds this menu as its last item.
            Return "Additional Utilities"
        End Get
    End Property


    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ApUtilsMenu"
        End Get
    End Property
End Class
