' Defines the ArcMap toolbar titled "IXDEZO Aggregator", which holds six commands referenced by
' ProgID. COM registration and unregistration add or remove the class's CLSID key in the
' MxCommandBars component category, which is how ArcMap finds the toolbar. The constructor then
' fills the toolbar with the commands in display order.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
''' <summary>
''' ArcMap toolbar that groups the IXDEZO Aggregator commands. It becomes visible to ArcMap only after
''' registration under the MxCommandBars component category.
''' </summary>
<Guid(IXDEZODepositionTools.ClassId), ClassInterface(ClassInterfaceType.None)> _
<ProgId("ESRI.PRIREFEN.ArcHydroTools.IXDEZODepositionTools")> _
Public NotInheritable Class IXDEZODepositionTools
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseToolbar

#Region "COM GUIDs"
    ''' <summary>
    ''' ClassId feeds the Guid attribute on the class, so it is the CLSID under which the toolbar is
    ''' registered and looked up.
    ''' </summary>
    Public Const ClassId As String = "CB48B7DB-776C-412C-9C19-2D4F0533987D"
    Public Const InterfaceId As String = "84C9F716-9463-417A-830D-7A0E750D21E7"
    Public Const EventsId As String = "ACEDE0AC-A408-4328-A7B6-E836C7369AB1"
#End Region

#Region "Component Category Registration"
    ''' <summary>
    ''' COM registration calls this with this type, and it forwards to the category registrar so
    ''' that ArcMap lists the toolbar.
    ''' </summary>
    <ComRegisterFunctionAttribute(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunctionAttribute(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes, so the key ends in the type's GUID wrapped in
        ' literal braces, the usual CLSID key form.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region
#End Region
    ''' <summary>
    ''' Each item is a command ProgID, and the toolbar shows the buttons in the order they are
    ''' added, so reordering these lines reorders the buttons.
    ''' </summary>
    Public Sub New()
        Me.AddItem("ESRI.PRIREFEN.MiviBex.MenuDeposition")
        Me.AddItem("ESRI.PRIREFEN.MiviBex.GenerateDepositionChart")
        Me.AddItem("ESRI.PRIREFEN.MiviBex.BatchDeposition")
        Me.AddItem("ESRI.PRIREFEN.MiviBex.DBSetup")
        Me.AddItem("ESRI.PRIREFEN.MiviBex.ClearDisplay")
        Me.AddItem("ESRI.PRIREFEN.MiviBex.Help")
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "IXDEZO Aggregator"
        End Get
    End Property
    ''' <summary>
    ''' Name is the toolbar's internal identifier and is kept distinct from the Caption that users
    ''' see.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "ESRI.PRIREFEN.MiviBex.IXDEZODepositionTools"
        End Get
    End Property
End Class
