' Defines four ArcMap menus, each a COM-visible class implementing IMenuDef. For each menu,
' ItemCount tells the framework how many positions to request, and GetItemInfo fills the item
' definition for each position with a command ProgID and a group flag. Every class carries the
' same pair of shared registration routines. On COM registration they join the MxCommandBars
' component category and add a subkey named after the class id under the current user's ArcCatalog
' PremierToolbars key. On unregistration they undo both steps. The classes share no state, but
' inside each class ItemCount and the Select Case in GetItemInfo must cover the same positions.
Imports Microsoft.Win32

''' <summary>
''' The Guid attribute and the first ComClass argument carry the same class id; the other two
''' ComClass arguments are the interface and event ids.
''' </summary>
<System.Runtime.InteropServices.Guid("A48AEE81-94D7-4786-9BE2-085C4670B1B4"), _
ComClass("A48AEE81-94D7-4786-9BE2-085C4670B1B4", "BB64026D-04F3-4381-99C7-784A594A0C7B", "F359A742-65D2-456A-94F4-1A01F0F24D90")> _
Public Class MenuHMS
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

    ''' <summary>
    ''' Runs when the assembly is registered for COM; regKey arrives as the class's registry path,
    ''' for example HKEY_CLASSES_ROOT\CLSID\{A48AEE81-94D7-4786-9BE2-085C4670B1B4}.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)


        ' Category registration takes the full path, so it has to run before regKey is cut down
        ' below.
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim GUID As String
        Dim strKey As String
        Dim pKey As RegistryKey

        ' Keeps only the text after the last backslash, so the example path becomes
        ' {A48AEE81-94D7-4786-9BE2-085C4670B1B4}; a string with no backslash gives LastIndexOf -1,
        ' and adding 1 keeps the whole string.
        regKey = regKey.Substring(regKey.LastIndexOf("\") + 1)
        GUID = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        ' Opened writable because a subkey is added; OpenSubKey returns Nothing when the key does
        ' not exist, and then no subkey is created while registration still completes.
        pKey = Registry.CurrentUser.OpenSubKey(GUID, True)
        If Not pKey Is Nothing Then
            ' CreateSubKey opens the subkey when it already exists, so registering twice does not
            ' fail.
            pKey.CreateSubKey(regKey)
            pKey.Close()
        End If

    End Sub
    ''' <summary>
    ''' Mirror of Reg, run when the assembly is unregistered; it trims regKey the same way, so it
    ''' targets the same subkey name Reg created.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        ' Uses the untrimmed path, matching the Register call in Reg.
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

        Dim GUID As String
        Dim strKey As String
        Dim pKey As RegistryKey

        regKey = regKey.Substring(regKey.LastIndexOf("\") + 1)
        GUID = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        ' As in Reg, a missing parent key is skipped without error.
        pKey = Registry.CurrentUser.OpenSubKey(GUID, True)
        If Not pKey Is Nothing Then
            ' False lets unregistering go on when Reg did not create the subkey.
            pKey.DeleteSubKey(regKey, False)
            pKey.Close()
        End If

    End Sub
    ''' <summary>
    ''' Text the user sees; Name below is the menu's identifier and here happens to hold the same
    ''' text.
    ''' </summary>
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "HMS"
        End Get
    End Property
    ''' <summary>
    ''' The framework asks for positions 0 to ItemCount - 1, and a position without a Case leaves
    ''' itemDef as it came in. Each ID is a ProgID the framework resolves to a command or menu.
    ''' Group = True starts a new group, so separators fall before positions 0, 1, 2, 5, 6, 10 and
    ''' 12, and the other items join the group above them.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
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
                ' Unlike the other IDs, this one ends in the name of a menu class defined in this
                ' file, MenuHMSLegend.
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
    ''' <summary>
    ''' Must stay in step with GetItemInfo: 13 means positions 0 to 12 are requested.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 13
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "HMS"
        End Get
    End Property
End Class

''' <summary>
''' Same registration pattern as MenuHMS but with its own ids, so this menu gets its own
''' PremierToolbars subkey and category entry.
''' </summary>
<System.Runtime.InteropServices.Guid("4B28946E-EC20-45F1-8AE7-B1D5C688B2E3"), _
ComClass("4B28946E-EC20-45F1-8AE7-B1D5C688B2E3", "75E8EDEE-F6F7-4922-91C2-7C3ABA2FC108", "864D4474-4FC5-4492-BC39-9B71C7C94F6D")> _
Public Class MenuHMSLegend
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

    <System.Runtime.InteropServices.ComRegisterFunction()> _
            Public Shared Sub Reg(ByVal regKey As String)


        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim GUID As String
        Dim strKey As String
        Dim pKey As RegistryKey

        regKey = regKey.Substring(regKey.LastIndexOf("\") + 1)
        GUID = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        pKey = Registry.CurrentUser.OpenSubKey(GUID, True)
        If Not pKey Is Nothing Then
            pKey.CreateSubKey(regKey)
            pKey.Close()
        End If

    End Sub
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

        Dim GUID As String
        Dim strKey As String
        Dim pKey As RegistryKey

        regKey = regKey.Substring(regKey.LastIndexOf("\") + 1)
        GUID = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        pKey = Registry.CurrentUser.OpenSubKey(GUID, True)
        If Not pKey Is Nothing Then
            pKey.DeleteSubKey(regKey, False)
            pKey.Close()
        End If

    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Toggle Legend"
        End Get
    End Property

    ''' <summary>
    ''' Both items have Group = False, so they stay in one group with no separator between them.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.HMSLegend"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.HMSLegendRegular"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            ' Name and Caption differ here: the identifier is MenuHMSLegend while the user sees
            ' Toggle Legend.
            Return "MenuHMSLegend"
        End Get
    End Property


End Class

''' <summary>
''' The attributes are listed in the opposite order to the classes above, which changes nothing; the
''' ComClass class id still equals the Guid.
''' </summary>
<ComClass("1F4719B8-4B20-48B6-847E-BF3C89C2C3AE", "DD86F9BF-5E20-46E3-8B53-80136E6BA963", "AE73CB95-224F-42D5-9AF6-274339113F0D"), _
System.Runtime.InteropServices.Guid("1F4719B8-4B20-48B6-847E-BF3C89C2C3AE")> _
Public Class MenuHMSProjectSetup
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

    <System.Runtime.InteropServices.ComRegisterFunction()> _
            Public Shared Sub Reg(ByVal regKey As String)


        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim GUID As String
        Dim strKey As String
        Dim pKey As RegistryKey

        regKey = regKey.Substring(regKey.LastIndexOf("\") + 1)
        GUID = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        pKey = Registry.CurrentUser.OpenSubKey(GUID, True)
        If Not pKey Is Nothing Then
            pKey.CreateSubKey(regKey)
            pKey.Close()
        End If

    End Sub
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

        Dim GUID As String
        Dim strKey As String
        Dim pKey As RegistryKey

        regKey = regKey.Substring(regKey.LastIndexOf("\") + 1)
        GUID = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        pKey = Registry.CurrentUser.OpenSubKey(GUID, True)
        If Not pKey Is Nothing Then
            pKey.DeleteSubKey(regKey, False)
            pKey.Close()
        End If

    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Project Setup"
        End Get
    End Property

    ''' <summary>
    ''' Positions 0 to 3 each assign an item.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.FendeTo.DataMgtProjectSetup"
                ' Positions 0, 1 and 3 start groups, so position 2 shares the group begun at
                ' position 1.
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

    ''' <summary>
    ''' 4 means positions 0 to 3 are requested from GetItemInfo.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "ProjectSetup"
        End Get
    End Property


End Class

''' <summary>
''' Same registration pattern again; this class alone declares a constructor, and it only calls the
''' base constructor.
''' </summary>
<ComClass("AB7206DD-8718-477E-B66B-1CC53EA6B9C0", "B02EBFC2-BD1A-466D-AB5D-D26EF8E437FD", "B030AC4D-7BE7-4CED-8012-034F92DE0A40"), _
System.Runtime.InteropServices.Guid("AB7206DD-8718-477E-B66B-1CC53EA6B9C0")> _
Public Class MenuHydrologicParam
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

    <System.Runtime.InteropServices.ComRegisterFunction()> _
            Public Shared Sub Reg(ByVal regKey As String)


        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)

        Dim GUID As String
        Dim strKey As String
        Dim pKey As RegistryKey

        regKey = regKey.Substring(regKey.LastIndexOf("\") + 1)
        GUID = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        pKey = Registry.CurrentUser.OpenSubKey(GUID, True)
        If Not pKey Is Nothing Then
            pKey.CreateSubKey(regKey)
            pKey.Close()
        End If

    End Sub
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)

        Dim GUID As String
        Dim strKey As String
        Dim pKey As RegistryKey

        regKey = regKey.Substring(regKey.LastIndexOf("\") + 1)
        GUID = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        pKey = Registry.CurrentUser.OpenSubKey(GUID, True)
        If Not pKey Is Nothing Then
            pKey.DeleteSubKey(regKey, False)
            pKey.Close()
        End If

    End Sub

#Region "Constructor and Methods"
    Public Sub New()
        MyBase.New()
    End Sub
#End Region
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Parameters"
        End Get
    End Property

    ''' <summary>
    ''' Ungrouped positions join the item above them: 3 follows 2, 6 follows 5, and 8, 9 and 10 all
    ''' follow 7 without separators.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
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

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' Equals the highest Case in GetItemInfo plus one, 11 + 1 = 12.
            Return 12
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "HydrologicParameters"
        End Get
    End Property

End Class
