Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF.CATIDs
Namespace ESRI.PRIREFEN.TimeSeriesMgr
<ComClass(MenuTS.ClassId, MenuTS.InterfaceId, MenuTS.EventsId), _
 ProgId("ESRI.PRIREFEN.TimeSeriesMgr.MenuTS")> _
Public NotInheritable Class MenuTS
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseMenu


#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "0ade7e5b-e19a-4b6e-a52f-d5cafae2b662"
    Public Const InterfaceId As String = "270df3d4-c209-4e64-9d5a-a377b660ebca"
    Public Const EventsId As String = "dcd5878f-b1b1-4076-8be1-78303793e01f"
#End Region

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

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces give literal ones, so the class GUID yields
        ' "HKEY_CLASSES_ROOT\CLSID\{0ade7e5b-e19a-4b6e-a52f-d5cafae2b662}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Registers the class in the ArcMap command bars category so the menu can be placed in the
        ' application.
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Must build the same key as registration, or the entry is not removed.
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Sub New()
        MyBase.New()

        'COMMENTS: The following group and items are listed in the order to appear in the menu
        '       They can be rearranged to show in different order

        With Me
            ' create the popup menu items
            .AddItem("ESRI.PRIREFEN.TimeSeriesMgr.CmdTSDisplay")
            ' Each BeginGroup puts a separator before the next item added.
            .BeginGroup()
            ' Item strings are ProgIDs and must match the ProgId of each registered command class.
            .AddItem("ESRI.PRIREFEN.TimeSeriesMgr.CmdIDTransfer")
            .AddItem("ESRI.PRIREFEN.TimeSeriesMgr.CmdTSValueTrans")
            .BeginGroup()
            .AddItem("ESRI.PRIREFEN.TimeSeriesMgr.CmdSCurve")
            .AddItem("ESRI.PRIREFEN.TimeSeriesMgr.CmdSCurveAcc")
            .AddItem("ESRI.PRIREFEN.TimeSeriesMgr.CmdSCurveExport")
            .BeginGroup()
            .AddItem("ESRI.PRIREFEN.TimeSeriesMgr.CmdMasterInterpolator")

        End With
    End Sub
    Public Overrides ReadOnly Property Caption() As String
        Get
            Caption = "Time Series Processing"
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Name = "MenuTS"
        End Get
    End Property

End Class
End Namespace
