' Defines the ArcMap menu captioned Preprocessing, whose items are terrain preprocessing commands
' named by ProgID and split into four groups. COM registration adds the class's CLSID key to the
' MxCommandBars category so ArcMap can list it among its command bars, and unregistration removes
' that entry.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.SystemUI


<ProgId("ESRI.PRIREFEN.FendeTo.MenuTerrainPreprocessing"), _
ComClass(MenuTerrainPreprocessing.ClassId, MenuTerrainPreprocessing.InterfaceId, MenuTerrainPreprocessing.EventsId)> _
Public NotInheritable Class MenuTerrainPreprocessing
    Inherits BaseMenu

    Public Const ClassId As String = "79f0e0e0-38de-4266-ae91-74787dcb0ffc"
    Public Const InterfaceId As String = "5a41af33-90e1-47bd-8774-f1f3f13b8d95"
    Public Const EventsId As String = "b31cc63f-14bb-4e0b-a2f8-0bc5fd20fa95"

    ''' <summary>
    ''' Runs when the assembly is registered for COM and is passed this type, so the type's GUID
    ''' names the registry key.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> Public Shared Sub RegisterFunction(ByVal registerType As [Type])
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> Public Shared Sub UnregisterFunction(ByVal registerType As [Type])
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As [Type])
        ' The doubled braces produce literal braces, so for this class the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{79f0e0e0-38de-4266-ae91-74787dcb0ffc}.
        Dim regKey As [String] = [String].Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As [Type])
        Dim regKey As [String] = [String].Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
    End Sub

#End Region


    ''' <summary>
    ''' Items appear in the order they are added. Each BeginGroup starts a new separated group at
    ''' the next item, which gives groups of one, three, five and three commands.
    ''' </summary>
    Public Sub New()

        Me.AddItem("ESRI.PRIREFEN.FendeTo.DataMgtTerrainPreprocessing")
        Me.BeginGroup()
        Me.AddItem("ESRI.PRIREFEN.FendeTo.DEMReconditioning")
        Me.AddItem("ESRI.PRIREFEN.FendeTo.BuildWalls")
        Me.AddItem("ESRI.PRIREFEN.FendeTo.FillSinks")
        Me.BeginGroup()
        Me.AddItem("ESRI.PRIREFEN.FendeTo.FlowDirection")
        Me.AddItem("ESRI.PRIREFEN.FendeTo.FlowAccumulation")
        Me.AddItem("ESRI.PRIREFEN.FendeTo.StreamDefinition")
        Me.AddItem("ESRI.PRIREFEN.FendeTo.StreamSegmentation")
        Me.AddItem("ESRI.PRIREFEN.FendeTo.CatchmentGridDelineation")
        Me.BeginGroup()
        Me.AddItem("ESRI.PRIREFEN.FendeTo.CatchmentPolygonProcessing")
        Me.AddItem("ESRI.PRIREFEN.FendeTo.DrainageLineProcessing")
        Me.AddItem("ESRI.PRIREFEN.FendeTo.AdjointCatchmentProcessing")


    End Sub

    ''' <summary>
    ''' Caption is the text shown on the menu, while Name stays fixed as the identifier.
    ''' </summary>
    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "Preprocessing"
        End Get
    End Property

    ' Implements the Name property. Used by ArcGIS to reference this menu
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "MenuTerrainPreprocessing"
        End Get
    End Property

End Class
