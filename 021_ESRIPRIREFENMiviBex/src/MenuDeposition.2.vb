' Defines a four-item "Data Preparation" menu for ArcGIS desktop and exposes it to COM. On COM
' registration the class joins the MxCommandBars category and gets a subkey under the current
' user's ArcCatalog PremierToolbars settings. Unregistration undoes both. The host reads
' ItemCount, then calls GetItemInfo once per position.
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

<Guid("896FE07A-D232-4927-9124-C6DA8BE2CECF")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class MenuDeposition
    Implements ESRI.ArcGIS.SystemUI.IMenuDef

    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
        Dim subKey As String
        Dim toolbarKey As Microsoft.Win32.RegistryKey
        ' The subkey name is the text after the final backslash of regKey. With no backslash,
        ' LastIndexOf gives -1, so the whole string is used.
        Dim toolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        subKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        toolbarKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKey, True)
        ' If the ArcCatalog settings key is absent, nothing is written and no error is raised.
        If Not toolbarKey Is Nothing Then
            toolbarKey.CreateSubKey(toolbarName).Close()
            toolbarKey.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
        Dim subKey As String
        Dim toolbarKey As Microsoft.Win32.RegistryKey
        Dim toolbarName As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        subKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        toolbarKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKey, True)
        If Not toolbarKey Is Nothing Then
            ' Passing False means an already-missing subkey does not throw.
            toolbarKey.DeleteSubKey(toolbarName, False)
            toolbarKey.Close()
        End If
    End Sub

    Public Sub New()
    End Sub

    Public ReadOnly Property Caption() As String Implements IMenuDef.Caption
        Get
            Return "Data Preparation"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IMenuDef.GetItemInfo
        ' Positions 0 to 3 each map to one command ID. Group True marks that item as starting a
        ' new group. Any other position leaves itemDef untouched.
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.MiviBex.DataManagement"
                itemDef.Group = False

            Case 1
                itemDef.ID = "ESRI.PRIREFEN.MiviBex.PreprocessDeposition"
                itemDef.Group = True

            Case 2
                itemDef.ID = "ESRI.PRIREFEN.MiviBex.StudyAreaIntersect"
                itemDef.Group = False

            Case 3
                itemDef.ID = "ESRI.PRIREFEN.MiviBex.GroupUngroup"
                itemDef.Group = True

        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IMenuDef.ItemCount
        Get
            ' This must match the number of cases in GetItemInfo.
            Return 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IMenuDef.Name
        Get
            Return "Data Preparation"
        End Get
    End Property

End Class
