' Defines an ArcMap toolbar that lists seven commands by ProgID string in a fixed order.
' Registering the class in the MxCommandBars category makes ArcMap offer it. ArcMap reads
' ItemCount and then calls GetItemInfo once for each position from 0 to ItemCount minus 1.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF.CATIDs

<Guid("39ABE269-B82B-439F-A8F6-E8FEF455C6F9"), _
  ClassInterface(ClassInterfaceType.None), _
  ComClass("39ABE269-B82B-439F-A8F6-E8FEF455C6F9", "3B7F8E04-66C0-4013-837C-C4DBB2F393E8", "0D443861-44C6-4036-9B9A-A8598EDA5AA3")> _
  Public Class LANVANEXTools
    Implements IToolBarDef

    ''' <summary>
    ''' Called during COM registration so that ArcMap lists this toolbar among its command bars.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
    End Sub

    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
    End Sub


    ''' <summary>
    ''' A position outside 0 to 6 matches no case and leaves itemDef unset. Because Group is False
    ''' for every item, no separators are drawn.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef) Implements IToolBarDef.GetItemInfo
        Select Case pos
            Case 0
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.MenuSurfaceConnectivity"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.HEPList"
                itemDef.Group = False
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.CreateHEP"
                itemDef.Group = False
            Case 3
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.CreateHEPBridge"
                itemDef.Group = False
            Case 4
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.HEPLayersList"
                itemDef.Group = False
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.DeleteHEP"
                itemDef.Group = False
            Case 6
                itemDef.ID = "ESRI.PRIREFEN.AHConnectivity.Help"
                itemDef.Group = False
        End Select

    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements IToolBarDef.ItemCount
        Get
            ' Must equal the number of cases in GetItemInfo.
            ItemCount = 7
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IToolBarDef.Name
        Get
            Name = "LANVANEX - Connectivity Tools"
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements IToolBarDef.Caption
        Get
            Caption = "LANVANEX - Connectivity Tools"
        End Get
    End Property

End Class
