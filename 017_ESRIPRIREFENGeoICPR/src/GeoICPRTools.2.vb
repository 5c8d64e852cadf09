' Defines an ArcMap toolbar of six items and registers it in ArcMap's command bar category so it
' shows up in the toolbar list. ArcMap reads ItemCount, then calls GetItemInfo once per position
' to learn which command sits there (by ProgID) and whether a separator comes before it.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' The first GUID is the CLSID under which this toolbar is registered.
''' </summary>
<ComClass("a13f407c-abba-4723-89f9-0c8073866af6", "84b157af-efd0-453e-ab1e-cd434772de09", "7e4ae8ff-be4a-4655-a804-cd0ff3e4419c")> _
Public Class GeoICPRTools
    Implements IToolBarDef

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM passes in the registry key, which is used to add this class to the MxCommandBars
    ''' category; Unreg removes it from the same category.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.ADF.CATIDs.MxCommandBars.Unregister(regKey)
    End Sub
#End Region

    Public Sub New()

    End Sub

#Region "IToolBarDef Members"
    ''' <summary>
    ''' pos runs from 0 to ItemCount - 1. A position outside 0 to 5 leaves itemDef unchanged, so the
    ''' cases and ItemCount must stay in step. Each ID is the ProgID of a command that must itself
    ''' be registered.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IToolBarDef.GetItemInfo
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
                ' Group set to True starts a new group, which draws a separator before the
                ' post-processing menu.
                itemDef.Group = True
            Case 5
                itemDef.ID = "ESRI.PRIREFEN.GeoICPR.Help"
                itemDef.Group = False
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IToolBarDef.ItemCount
        Get
            ' Must equal the number of cases handled in GetItemInfo.
            Return 6
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Name
        Get
            Return "GeoICPR Tools"
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Caption
        Get
            Return "GeoICPR Tools"
        End Get
    End Property
#End Region

End Class
