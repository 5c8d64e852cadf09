' Defines an ArcMap toolbar of six commands. The host reads ItemCount, then calls GetItemInfo once
' for each position to learn which command ProgID fills that slot, and uses Name and Caption to
' identify and title the bar. Reg and Unreg run during COM registration to add the class to, or
' remove it from, the MxCommandBars category so the host can find it.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

<Guid("a13f407c-abba-4723-89f9-0c8073866af6"),ClassInterface(ClassInterfaceType.None),ComClass("a13f407c-abba-4723-89f9-0c8073866af6", "84b157af-efd0-453e-ab1e-cd434772de09", "7e4ae8ff-be4a-4655-a804-cd0ff3e4419c")> _
Public Class GeoICPRTools
    Implements ESRI.ArcGIS.SystemUI.IToolBarDef


    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommandBars.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
    End Sub

    ''' <summary>
    ''' Positions 0 to 5 each map to one command ProgID; any other position leaves itemDef
    ''' untouched. Group = True at position 4 starts a new group, so a separator sits before the
    ''' menu item.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IToolBarDef.GetItemInfo
        '' Assign ID to the commands added to the toolbar

        Select Case pos


            Case 0

                itemDef.ID = "ESRI.PRIREFEN.GeoICPR.SeedPointList"
                itemDef.Group = False

            Case 1
                itemDef.ID = "ESRI.PRIREFEN.GeoICPR.CreateICPRSeedPoint"
                itemDef.Group = False


            Case 2

                itemDef.ID = "ESRI.PRIREFEN.GeoICPR.ICPRLinkList"
                itemDef.Group = False

            Case 3
                itemDef.ID = "ESRI.PRIREFEN.GeoICPR.CreateICPRLink"
                itemDef.Group = False

            Case 4

                itemDef.ID = "ESRI.PRIREFEN.GeoICPR.MenuPostProc"
                itemDef.Group = True
            Case 5

                itemDef.ID = "ESRI.PRIREFEN.GeoICPR.Help"
                itemDef.Group = False


        End Select


    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IToolBarDef.ItemCount
        Get
            ' Must equal the number of Case branches in GetItemInfo (0 to 5). Raising it without
            ' adding a case leaves the new slot without an ID.
            ItemCount = 6
        End Get
    End Property



    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Name
        Get
            Name = "GeoICPR Tools"
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Caption
        Get
            Caption = "GeoICPR Tools"
        End Get
    End Property
End Class
