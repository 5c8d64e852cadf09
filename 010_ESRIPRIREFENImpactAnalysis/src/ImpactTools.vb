' Defines an ArcMap toolbar as a COM class named "Impact Analysis Tools". The COM registration
' hooks add the class to, and remove it from, ArcMap's command bar category. ArcMap then reads
' ItemCount and calls GetItemInfo once for each position from 0 to 5 to learn which command ID
' sits there.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS

<ComClass("a8acbf63-df19-45de-96e5-89688e35ce01", "e45ed08b-1734-4e62-9884-f4d42b0ef9fb", "d7377483-aca2-432c-9f01-302bec65a65e")> _
Public Class ImpactTools
    Implements IToolBarDef

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Runs during COM registration with the class's registry key, and puts this class in
        ' ArcMap's command bar category so ArcMap lists the toolbar.
        MxCommandBars.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
    End Sub
#End Region
    Public Sub New()
    End Sub
    ''' <summary>
    ''' A pos outside 0 to 5 matches no Case and leaves itemDef unset. Group = False on every item
    ''' means no separator is drawn before any of them.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements IToolBarDef.GetItemInfo
        Select Case pos
            Case 0 : itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.MenuImpactAnalysis" : itemDef.Group = False
            Case 1 : itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.ImpactDelineation" : itemDef.Group = False
            Case 2 : itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.ImpactTrace" : itemDef.Group = False
            Case 3 : itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.GenerateReport" : itemDef.Group = False
            Case 4 : itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.ExportData" : itemDef.Group = False
            Case 5 : itemDef.ID = "ESRI.PRIREFEN.ImpactAnalysis.Help" : itemDef.Group = False
        End Select
    End Sub
    Public ReadOnly Property ItemCount() As Integer Implements IToolBarDef.ItemCount
        Get
            ' This must equal the number of Case branches in GetItemInfo, or some positions get no
            ' command ID.
            Return 6
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements IToolBarDef.Name
        Get
            Return "Impact Analysis Tools"
        End Get
    End Property
    Public ReadOnly Property Caption() As String Implements IToolBarDef.Caption
        Get
            Return "Impact Analysis Tools"
        End Get
    End Property

End Class
