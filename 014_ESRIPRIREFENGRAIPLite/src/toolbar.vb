' Defines the GRAIP Lite ArcMap toolbar and registers it in the ArcMap command bar category. The
' framework reads ItemCount and then calls GetItemInfo for each position from zero up to learn
' which command to place there. Each command is identified by its string ID.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices

<ComClass("647929b5-8d03-4957-92d1-05ef00fcc21c", "bb8ae2d7-ad11-4d53-a4e8-2790a4cfb8a5", "da7cae1e-d1b9-4f86-8556-73fe6ca32d3a")> _
Public Class toolbar
    Implements ESRI.ArcGIS.SystemUI.IToolBarDef


#Region "Registration"

    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
    End Sub

    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
    End Sub

#End Region
    Public Sub New()
    End Sub

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IToolBarDef.GetItemInfo
        ' Positions 0, 1 and 2 receive the main, create-road and help commands in that order, and
        ' none of them starts a new group; any other position leaves itemDef untouched.
        Select Case pos

            Case 0
                itemDef.ID = "ESRI.PRIREFEN.GRAIPLite.GLMain"
                itemDef.Group = False
            Case 1
                itemDef.ID = "ESRI.PRIREFEN.GRAIPLite.GLCreateRoad"
                itemDef.Group = False
            Case 2
                itemDef.ID = "ESRI.PRIREFEN.GRAIPLite.GLHelp"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IToolBarDef.ItemCount
        Get
            ' Must equal the number of cases in GetItemInfo; a larger count would ask for
            ' positions that no case fills.
            Return 3
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Name
        Get
            Return "GRAIPLite"
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Caption
        Get
            Return "GRAIP Lite"
        End Get
    End Property
End Class
