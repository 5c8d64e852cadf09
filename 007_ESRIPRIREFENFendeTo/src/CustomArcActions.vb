' Defines six ArcGIS menus and one dockable window definition that the host finds through COM
' registration. Each menu class registers itself in the command bar category when the assembly is
' registered. It also adds a subkey named after its class key under the current user's ArcCatalog
' PremierToolbars key, and unregistration undoes both steps. The host reads ItemCount, then calls
' GetItemInfo once per position to learn each item's command ID and whether a new group starts
' there. The window class caches the application, document, focus map and page layout in OnCreate,
' moves its event subscriptions whenever those objects are replaced, and detaches them in
' OnDestroy.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' The three ComClass GUIDs are the class, interface and event identities that COM registration
''' records for this menu. Changing them makes the host see a different component, so existing
''' registrations and toolbar entries no longer match.
''' </summary>
<ComClass("1F4719B8-4B20-48B6-847E-BF3C89C2C3AE", "DD86F9BF-5E20-46E3-8B53-80136E6BA963", "AE73CB95-224F-42D5-9AF6-274339113F0D")> _
Public Class MenuHMSProjectSetup
    Implements IMenuDef
#Region "Registration Code"
    ''' <summary>
    ''' COM registration calls this with the registry path of this class's key. The class is first
    ''' added to the command bar category, and then a subkey is recorded for ArcCatalog.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
        ' The key name is the text after the last backslash: for "CLSID\{X}" it is "{X}". With no
        ' backslash, LastIndexOf gives -1, so the whole string is used.
        Dim KeyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyPath As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' The key is opened writable. If ArcCatalog's PremierToolbars key does not exist,
        ' OpenSubKey returns Nothing and registration completes without creating it.
        Dim TBKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not TBKey Is Nothing Then
            ' CreateSubKey opens an existing subkey instead of failing, so registering twice
            ' leaves a single entry.
            TBKey.CreateSubKey(KeyName)
            TBKey.Close()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors Reg in the same order: the category entry is removed first, then the PremierToolbars
    ''' subkey with the same derived name.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
        Dim KeyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyPath As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim TBKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not TBKey Is Nothing Then
            ' Passing False means a subkey that is already gone raises no error, so repeated
            ' unregistration is harmless.
            TBKey.DeleteSubKey(KeyName, False)
            TBKey.Close()
        End If
    End Sub
#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Project Setup"
        End Get
    End Property

    ''' <summary>
    ''' Each position fills the ID and Group of the item definition the host passes in. A position
    ''' with no Case leaves itemDef untouched, so positions must stay within 0 to ItemCount minus
    ''' one.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements _
IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.DataMgtProjectSetup"
                ' Group set to True starts a new group at this item. Here positions 0, 1 and 3
                ' each begin one, so the menu forms {0}, {1, 2} and {3}.
                itemDef.Group = True
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.StartNewProject"
                itemDef.Group = True
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.GenerateProject"
                itemDef.Group = False
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.RemoveProject"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements _
IMenuDef.ItemCount
        Get
            ' This must equal the highest position handled in GetItemInfo plus one. 4 covers
            ' positions 0 to 3.
            Return 4
        End Get
    End Property

    ''' <summary>
    ''' Name is the internal identifier, kept separate from the Caption the user sees.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "ProjectSetup"

        End Get
    End Property

End Class

''' <summary>
''' Menu captioned "Characteristics" with eight command items. Its registration code is identical to
''' the other menus, so its entry appears in the same PremierToolbars location.
''' </summary>
<ComClass("799AF38A-E577-4039-874B-360BAA6900FF", "A9776A5A-B062-42E5-BDED-FF254364BBEE", "6D6B7964-FF29-4E65-A990-8976050125F7")> _
Public Class MenuBasinCharacteristics
    Implements IMenuDef
#Region "Registration Code"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
        Dim KeyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyPath As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim TBKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not TBKey Is Nothing Then
            TBKey.CreateSubKey(KeyName)
            TBKey.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
        Dim KeyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyPath As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim TBKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not TBKey Is Nothing Then
            TBKey.DeleteSubKey(KeyName, False)
            TBKey.Close()
        End If
    End Sub
#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Characteristics"
        End Get
    End Property

    ''' <summary>
    ''' Group is True only at positions 1 and 3, so the items fall into {0}, {1, 2} and {3 through
    ''' 7}.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements _
IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.DataMgtBasinCharact"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.RiverLength"
                itemDef.Group = True
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.RiverSlope"
                itemDef.Group = False
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.BasinSlope"
                itemDef.Group = True
            Case 4
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.LongestFlowPath"
                itemDef.Group = False
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.BasinCentroid"
                itemDef.Group = False
            Case 6
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.CentroidElevationUpdate"
                itemDef.Group = False
            Case 7
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.CentroidalFlowPath"
                itemDef.Group = False
        End Select
    End Sub

    ''' <summary>
    ''' Eight is the highest Case handled above, which is 7, plus one. Adding a Case without raising
    ''' this leaves the new item unseen.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements _
IMenuDef.ItemCount
        Get
            Return 8
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "BasinCharacteristics"

        End Get
    End Property

End Class

''' <summary>
''' Menu captioned "Basin Processing" holding seven commands, registered in the same way as the
''' other menus.
''' </summary>
<ComClass("333E3911-12C7-42BD-BD7C-A787A73AFF88", "186FFE1F-C24D-46E5-B0D9-5E5D3F5740D2", "9568DFE6-7180-4028-B53D-06E9106EF1EE")> _
Public Class MenuBasinProcessing
    Implements IMenuDef
#Region "Registration Code"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
        Dim KeyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyPath As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim TBKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not TBKey Is Nothing Then
            TBKey.CreateSubKey(KeyName)
            TBKey.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
        Dim KeyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyPath As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim TBKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not TBKey Is Nothing Then
            TBKey.DeleteSubKey(KeyName, False)
            TBKey.Close()
        End If
    End Sub
#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Basin Processing"
        End Get
    End Property

    ''' <summary>
    ''' The new groups begin at positions 1 and 5, giving {0}, {1 through 4} and {5, 6}.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements _
IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.DataMgtBasinProcessing"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.BasinMerge"
                itemDef.Group = True
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.SubbasinDivideByMaxArea"
                itemDef.Group = False
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.RiverMerge"
                itemDef.Group = False
            Case 4
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.BasinSplit"
                itemDef.Group = False
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.ImportBatchPoints"
                itemDef.Group = True
            Case 6
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.BatchPointsDelineate"
                itemDef.Group = False
        End Select
    End Sub

    ''' <summary>
    ''' Seven matches Cases 0 through 6 in GetItemInfo.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements _
IMenuDef.ItemCount
        Get
            Return 7
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "BasinProcessing"

        End Get
    End Property

End Class

''' <summary>
''' Menu whose Caption and Name are both "HMS". At thirteen positions, it is the longest menu here.
''' </summary>
<ComClass("A48AEE81-94D7-4786-9BE2-085C4670B1B4", "BB64026D-04F3-4381-99C7-784A594A0C7B", "F359A742-65D2-456A-94F4-1A01F0F24D90")> _
Public Class MenuHMS
    Implements IMenuDef
#Region "Registration Code"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
        Dim KeyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyPath As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim TBKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not TBKey Is Nothing Then
            TBKey.CreateSubKey(KeyName)
            TBKey.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
        Dim KeyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyPath As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim TBKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not TBKey Is Nothing Then
            TBKey.DeleteSubKey(KeyName, False)
            TBKey.Close()
        End If
    End Sub
#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "HMS"
        End Get
    End Property

    ''' <summary>
    ''' Group is True at positions 0, 1, 2, 5, 6, 10 and 12, so the items form {0}, {1}, {2 to 4},
    ''' {5}, {6 to 9}, {10, 11} and {12}.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements _
IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.DataMgtHMS"
                itemDef.Group = True
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.MapToHMSUnits"
                itemDef.Group = True
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.HMSCheckData"
                itemDef.Group = True
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.HMSSchematicTopo"
                itemDef.Group = False
            Case 4
                ' This ID ends in the same text as the Name returned by MenuHMSLegend below, so
                ' the two must be kept in step when either is renamed.
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.MenuHMSLegend"
                itemDef.Group = False
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.AddCoordinates"
                itemDef.Group = True
            Case 6
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.PrepareDataForModelExport"
                itemDef.Group = True
            Case 7
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.ExportShapeFiles"
                itemDef.Group = False
            Case 8
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.LumpedBasinModel"
                itemDef.Group = False
            Case 9
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.GridCellFile"
                itemDef.Group = False
            Case 10
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.MenuMetModel"
                itemDef.Group = True
            Case 11
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.CreateHMSProject"
                itemDef.Group = False
            Case 12
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.ImportBasinFile"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements _
IMenuDef.ItemCount
        Get
            ' 13 covers positions 0 to 12.
            Return 13
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "HMS"

        End Get
    End Property

End Class

''' <summary>
''' Two-item menu captioned "Toggle Legend". Its Name matches the tail of the ID used at position 4
''' of MenuHMS.
''' </summary>
<ComClass("4B28946E-EC20-45F1-8AE7-B1D5C688B2E3", "75E8EDEE-F6F7-4922-91C2-7C3ABA2FC108", "864D4474-4FC5-4492-BC39-9B71C7C94F6D")> _
Public Class MenuHMSLegend
    Implements IMenuDef
#Region "Registration Code"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
        Dim KeyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyPath As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim TBKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not TBKey Is Nothing Then
            TBKey.CreateSubKey(KeyName)
            TBKey.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
        Dim KeyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyPath As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim TBKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not TBKey Is Nothing Then
            TBKey.DeleteSubKey(KeyName, False)
            TBKey.Close()
        End If
    End Sub
#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Toggle Legend"
        End Get
    End Property

    ''' <summary>
    ''' Neither position sets Group to True, so both items sit in one group with no break between
    ''' them.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements _
IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.HMSLegend"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.HMSLegendRegular"
                itemDef.Group = False
        End Select
    End Sub

    ''' <summary>
    ''' Two covers positions 0 and 1.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements _
IMenuDef.ItemCount
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "MenuHMSLegend"

        End Get
    End Property

End Class

''' <summary>
''' Menu captioned "Parameters", with twelve commands and internal Name "HydrologicParameters".
''' </summary>
<ComClass("AB7206DD-8718-477E-B66B-1CC53EA6B9C0", "B02EBFC2-BD1A-466D-AB5D-D26EF8E437FD", "B030AC4D-7BE7-4CED-8012-034F92DE0A40")> _
Public Class MenuHydrologicParam
    Implements IMenuDef
#Region "Registration Code"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
        Dim KeyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyPath As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim TBKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not TBKey Is Nothing Then
            TBKey.CreateSubKey(KeyName)
            TBKey.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
        Dim KeyName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim keyPath As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim TBKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
        If Not TBKey Is Nothing Then
            TBKey.DeleteSubKey(KeyName, False)
            TBKey.Close()
        End If
    End Sub
#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Parameters"
        End Get
    End Property

    ''' <summary>
    ''' Group is True at 0, 1, 2, 4, 5, 7 and 11, which splits the items into {0}, {1}, {2, 3}, {4},
    ''' {5, 6}, {7 to 10} and {11}.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements _
IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.DataMgtHydroParams"
                itemDef.Group = True
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.SelectHMSProcess"
                itemDef.Group = True
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.RiverAutoName"
                itemDef.Group = True
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.BasinAutoName"
                itemDef.Group = False
            Case 4
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.GridCellProcessing2"
                itemDef.Group = True
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.SubbasinParamFromRaster"
                itemDef.Group = True
            Case 6
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.SubbasinParamFromFeatures"
                itemDef.Group = False
            Case 7
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.MuskingumCunge"
                itemDef.Group = True
            Case 8
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.TR55Segments"
                itemDef.Group = False
            Case 9
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.TR55SegmentsParam"
                itemDef.Group = False
            Case 10
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.TR55ExportTt"
                itemDef.Group = False
            Case 11
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.CNLagMethod"
                itemDef.Group = True


        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements _
IMenuDef.ItemCount
        Get
            ' Twelve equals the last Case, 11, plus one.
            Return 12
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "HydrologicParameters"

        End Get
    End Property

End Class

<ComClass("3AEF329C-46F1-4252-B480-98D68B151126", "3D379A2B-6D7E-40A7-A418-C9004731B08F", "2D02C30D-6883-4078-A62B-256601D8AF4F")> _
Partial Public Class RiverProfileWin
    Implements IDockableWindowDef
#Region "Registration Code"
    ''' <summary>
    ''' Registers the window in the dockable window category. ComVisible False keeps this helper off
    ''' the COM interface, while the attribute still lets registration invoke it.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub OnRegister(ByVal regKey As String)
        MxDockableWindows.Register(regKey)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub OnUnRegister(ByVal regKey As String)
        MxDockableWindows.Unregister(regKey)
    End Sub
#End Region


    Public ReadOnly Property Caption() As String Implements IDockableWindowDef.Caption
        Get
            Return "River Profile."
        End Get
    End Property

    ''' <summary>
    ''' The host embeds the form through this handle. Reading Handle creates the form's window if it
    ''' does not exist yet, and ToInt32 converts the pointer to the Integer the interface requires.
    ''' </summary>
    Public ReadOnly Property ChildHWND() As Integer Implements IDockableWindowDef.ChildHWND
        Get
            Return m_dockWinForm.Handle.ToInt32
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IDockableWindowDef.Name
        Get

        End Get
    End Property

    ''' <summary>
    ''' The application cached in OnCreate. OnNewOpenDoc reads its current Document to detect a
    ''' replaced document.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication

    ''' <summary>
    ''' The same document object is held twice: through the interface, for FocusMap and PageLayout,
    ''' and through the class, whose NewDocument, OpenDocument and MapsChanged events are attached
    ''' to.
    ''' </summary>
    Private m_mxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_mxDocument As ESRI.ArcGIS.ArcMapUI.MxDocument
    ''' <summary>
    ''' Declared WithEvents, but its SelectionChanged handler is attached and detached explicitly.
    ''' The handler therefore follows this field only where AddHandler and RemoveHandler are called.
    ''' </summary>
    Private WithEvents m_map As ESRI.ArcGIS.Carto.Map
    ''' <summary>
    ''' Kept so that FocusMapChanged can be detached from the exact layout it was attached to.
    ''' </summary>
    Private m_pageLayout As ESRI.ArcGIS.Carto.PageLayout

    ''' <summary>
    ''' The form is created before the Try, so UserData and ChildHWND have a form even when the hook
    ''' is not ArcMap or caching fails.
    ''' </summary>
    Public Sub OnCreate(ByVal hook As Object) Implements _
        IDockableWindowDef.OnCreate
        'Application management
        m_dockWinForm = New frmProfileWin
        Try
            ' Only an ArcMap application hook fills the cached fields. Any other hook leaves them
            ' Nothing, and OnDestroy's null checks then skip every RemoveHandler.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)
                m_mxDoc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                m_mxDocument = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.MxDocument)
                m_map = CType(m_mxDoc.FocusMap, ESRI.ArcGIS.Carto.Map)
                m_pageLayout = CType(m_mxDoc.PageLayout, ESRI.ArcGIS.Carto.PageLayout)
                ' SetupEvents runs only after all four references are assigned, so it can rely on
                ' each of them.
                SetupEvents()
            End If
        Catch e As Exception
            ' The exception is only traced, not rethrown. Fields assigned before the failure keep
            ' their values, and later ones stay Nothing.
            System.Diagnostics.Trace.TraceError(e.ToString())
        End Try

    End Sub


    ''' <summary>
    ''' Every subscription is detached from the currently cached object. Each group is guarded by a
    ''' null check, because OnCreate may have left fields unset.
    ''' </summary>
    Public Sub OnDestroy() Implements _
       IDockableWindowDef.OnDestroy
        If m_mxDocument IsNot Nothing Then
            RemoveHandler m_mxDocument.NewDocument, AddressOf DNewDocE
            RemoveHandler m_mxDocument.OpenDocument, AddressOf DOpenDocE
            RemoveHandler m_mxDocument.MapsChanged, AddressOf DMapsChangedE
        End If
        If m_map IsNot Nothing Then RemoveHandler m_map.SelectionChanged, AddressOf DSelChangedE
        If m_pageLayout IsNot Nothing Then RemoveHandler m_pageLayout.FocusMapChanged, AddressOf DFocusMapChangedE
    End Sub

    ''' <summary>
    ''' Returns the form so the host and other code can reach the window's content through the
    ''' dockable window.
    ''' </summary>
    Public ReadOnly Property UserData() As System.Object Implements _
        IDockableWindowDef.UserData
        Get
            Return m_dockWinForm
        End Get
    End Property

    ''' <summary>
    ''' Refreshes m_mxDoc unconditionally first, because the map and layout checks below read
    ''' FocusMap and PageLayout from it.
    ''' </summary>
    Private Sub OnNewOpenDoc()
        'setup events
        m_mxDoc = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
        ' Compares by reference. The three document handlers move only when the application now
        ' holds a different document object, which avoids attaching the same handler twice.
        If Not (m_mxDocument Is m_app.Document) Then
            RemoveHandler m_mxDocument.NewDocument, AddressOf DNewDocE
            RemoveHandler m_mxDocument.OpenDocument, AddressOf DOpenDocE
            RemoveHandler m_mxDocument.MapsChanged, AddressOf DMapsChangedE
            m_mxDocument = CType(m_app.Document, ESRI.ArcGIS.ArcMapUI.MxDocument)
            AddHandler m_mxDocument.NewDocument, AddressOf DNewDocE
            AddHandler m_mxDocument.OpenDocument, AddressOf DOpenDocE
            AddHandler m_mxDocument.MapsChanged, AddressOf DMapsChangedE
        End If
        ' The old map's handler is removed before the field is replaced. Without this, the old map
        ' would keep calling back after a switch.
        If Not (m_map Is m_mxDoc.FocusMap) Then
            If m_map IsNot Nothing Then RemoveHandler m_map.SelectionChanged, AddressOf DSelChangedE
            m_map = CType(m_mxDoc.FocusMap, ESRI.ArcGIS.Carto.Map)
            AddHandler m_map.SelectionChanged, AddressOf DSelChangedE
        End If
        ' The same reference check as for the map. FocusMapChanged stays attached to exactly one
        ' layout at a time.
        If Not (m_pageLayout Is m_mxDoc.PageLayout) Then
            If m_pageLayout IsNot Nothing Then RemoveHandler m_pageLayout.FocusMapChanged, AddressOf DFocusMapChangedE
            m_pageLayout = CType(m_mxDoc.PageLayout, ESRI.ArcGIS.Carto.PageLayout)
            AddHandler m_pageLayout.FocusMapChanged, AddressOf DFocusMapChangedE
        End If
        ' Runs last, so it sees the map that is current after any subscriptions have moved.
        OnSelectionChanged()
    End Sub

    ''' <summary>
    ''' Handles only a change of focus map. It relies on m_mxDoc already pointing at the current
    ''' document, which OnNewOpenDoc keeps true.
    ''' </summary>
    Private Sub OnMapsChanged()
        If Not (m_map Is m_mxDoc.FocusMap) Then
            If m_map IsNot Nothing Then RemoveHandler m_map.SelectionChanged, AddressOf DSelChangedE
            m_map = CType(m_mxDoc.FocusMap, ESRI.ArcGIS.Carto.Map)
            AddHandler m_map.SelectionChanged, AddressOf DSelChangedE
        End If
        OnSelectionChanged()
    End Sub

    ''' <summary>
    ''' Both OnNewOpenDoc and OnMapsChanged call this after the cached map is current, so anything
    ''' added here works against the newly focused map.
    ''' </summary>
    Private Sub OnSelectionChanged()
    End Sub


End Class
