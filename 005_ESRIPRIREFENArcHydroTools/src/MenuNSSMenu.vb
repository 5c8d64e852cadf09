' Builds a COM-visible ArcMap menu that lists NSS commands by ProgId. It has ten items in six
' groups, separated by BeginGroup calls. The shared register and unregister functions run during
' COM registration. They add or remove this class's CLSID key in the MxCommandBars category so
' ArcMap can find the menu. The three constants feed the ComClass attribute and fix the menu's COM
' identity. Caption and Name give the shown label and the internal identifier.
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework


<ComClass(MenuNSSMenu.ClassId, MenuNSSMenu.InterfaceId, MenuNSSMenu.EventsId), ProgId("ESRI.PRIREFEN.ArcHydroTools.MenuNSSMenu")> _
Public NotInheritable Class MenuNSSMenu
    Inherits BaseMenu


#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called by COM registration of the assembly, with this class's type.
    ''' </summary>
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
        ' Doubled braces are literal, so the GUID is written inside braces at the end of the CLSID
        ' path.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommandBars.Unregister(regKey)

    End Sub

#End Region

#Region "Class Definitions"
    ''' <summary>
    ''' Changing these gives the menu a new COM identity, so it must be registered again.
    ''' </summary>
    Public Const ClassId As String = "93c597d1-7318-4676-9788-455b1882bb18"
    Public Const InterfaceId As String = "8c340bb7-c788-4d33-88a5-0b122c67a5fc"
    Public Const EventsId As String = "df33fd0b-db3b-43e8-bdf7-0711c968f0cd"

    ''' <summary>
    ''' Items are named by ProgId, not by type. They appear in the order added, so each command must
    ''' be registered under exactly that ProgId.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'ArcHydro Menu definition

        Me.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdNSSDataMgt")

        ' Each BeginGroup puts a separator before the next item added.
        Me.BeginGroup()
        Me.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdNSSRemoveWatershed")

        Me.BeginGroup()
        Me.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdComputeNSSParameters")
        Me.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdCalculateRegression")

        Me.BeginGroup()
        Me.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdNSSLPGageExtrapolation")

        Me.BeginGroup()
        Me.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdNSSGageSelection")
        Me.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdNSSBasinCompare")

        Me.BeginGroup()
        Me.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdNSSBatchRegression")
        Me.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdNSSRecalcSlope")
        Me.AddItem("ESRI.PRIREFEN.ArcHydroTools.CmdNSSFloodFrequency")

    End Sub

    Public Overrides ReadOnly Property Caption() As String
        Get
            Return "NSS Menu"
        End Get
    End Property

    ''' <summary>
    ''' Internal identifier, which differs from the visible caption.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return "NSSMenu"
        End Get
    End Property

#End Region

End Class
