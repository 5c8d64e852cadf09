Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices

''' <summary>
''' The ApUtilities menu. Items are looked up by ProgID strings, so each string must equal the
''' ProgId attribute of its command, for example ESRI.PRIREFEN.ApUtilities.ApMergeConfigXML. Renaming a
''' ProgId drops its entry here.
''' </summary>
<ComClass(ApUtilityTools.ClassId, ApUtilityTools.InterfaceId, ApUtilityTools.EventsId), ProgId("ESRI.PRIREFEN.ApUtilities.ApUtilityTools")> _
Public NotInheritable Class ApUtilityTools
    Inherits BaseMenu

#Region "COM GUIDs"
    Public Const ClassId As String = "966c9e5e-40aa-49f1-a44c-b4a3a2890dec"
    Public Const InterfaceId As String = "7a76fd82-6a36-4351-87c0-869c87b0d5fc"
    Public Const EventsId As String = "a226c7e3-2236-4716-b543-cff63f5c9a33"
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

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Menus and toolbars register under the command bar category, not the command category
        ' used by the commands.
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Sub New()
        ' Entries appear in AddItem order. Each BeginGroup puts a separator before the next item.
        AddItem("ESRI.PRIREFEN.ApUtilities.ApSetTargetLocations")
        BeginGroup() 'Separator
        AddItem("ESRI.PRIREFEN.ApUtilities.ApXMLEditor")
        AddItem("ESRI.PRIREFEN.ApUtilities.ApMergeConfigXML")
        BeginGroup() 'Separator
        AddItem("ESRI.PRIREFEN.ApUtilities.ApUniqueIDTableMgr")
        AddItem("ESRI.PRIREFEN.ApUtilities.ApUniqueIDSwitch")
        AddItem("ESRI.PRIREFEN.ApUtilities.ApAssignUniqueID")
        BeginGroup() 'Separator
        ' Adding a menu's ProgID as an item nests it here as a submenu.
        AddItem("ESRI.PRIREFEN.ApUtilities.ApUtilsMenu")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "ApUtilities"
        End Get
    End Property

    ''' <summary>
    ''' This Name stays distinct from the toolbar's, although both show the caption "ApUtilities".
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ApUtilityTools"
        End Get
    End Property
End Class

''' <summary>
''' The ApUtilities toolbar. It holds only the ApUtilityTools menu, so every command is reached
''' through that drop-down.
''' </summary>
<ComClass(ApUtilityToolsCon.ClassId, ApUtilityToolsCon.InterfaceId, ApUtilityToolsCon.EventsId), ProgId("ESRI.PRIREFEN.ApUtilities.ApUtilityToolsCon")> _
Public NotInheritable Class ApUtilityToolsCon
    Inherits BaseToolbar

#Region "COM GUIDs"
    Public Const ClassId As String = "52d68173-69bb-4107-b9b9-cfa8e8a28543"
    Public Const InterfaceId As String = "916467f0-342b-4124-8b7b-81a192ce41d7"
    Public Const EventsId As String = "1be600c9-7cdc-4859-8de1-ab25e0f260c7"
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

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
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

        AddItem("ESRI.PRIREFEN.ApUtilities.ApUtilityTools")

    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "ApUtilities"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            ' This differs from the menu's Name "ApUtilityTools" so the two command bars can be
            ' told apart.
            Return "ApUtilityToolsCon"
        End Get
    End Property
End Class
