Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices


''' <summary>
''' This GUID must equal ClassId below, which registration writes under HKEY_CLASSES_ROOT\CLSID.
''' </summary>
<Guid("f60211d0-b587-4dad-8d3e-ef0b274868ff")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ESRI.PRIREFEN.WSHPTools.ApToolBar")> _
Public NotInheritable Class ApToolBar
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseToolbar

    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "f60211d0-b587-4dad-8d3e-ef0b274868ff"
    ''' <summary>
    ''' These IDs form the class's COM identity. Changing them breaks clients that are already
    ''' registered.
    ''' </summary>
    Public Const InterfaceId As String = "6d5467d9-8637-41a3-a8ed-6a3c76055cd9"
    Public Const EventsId As String = "11a28d4e-9095-4a50-b07e-d8decce48ecd"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces produce a literal pair of braces around the GUID in the registry key
        ' path.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Registering in the MxCommandBars category is what makes ArcMap list this as a toolbar.
        MxCommandBars.Register(regKey)

    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ApToolBar"/> class.
    ''' </summary>
    Public Sub New()

        ' Starts a group so that a separator appears before the items that follow.
        Me.BeginGroup()
        ' Refer to the BaseCommands or BaseTools help topics for a list
        ' of the Base Commands and Base Tools you can add to your toolbar,
        ' or enter their Progid directly, for example "ESRI_GeoProcessingUI.BufferWizard"

        Me.AddItem("ESRI.PRIREFEN.WSHPTools.CmdDeleteAll") 'Here Our developed extension will be added ;

        ' Items are added by ProgID, so each command must be registered under that ProgID before
        ' the toolbar can show it.
        Me.AddItem("ESRI.PRIREFEN.WSHPTools.MenuPrepro")

    End Sub

    ''' <summary>
    ''' Occurs when this toolbar is initialized.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        MyBase.OnCreate(hook)
    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Streamstats Setup"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            ' Name and Caption return the same text.
            Return "Streamstats Setup"
        End Get
    End Property

End Class
