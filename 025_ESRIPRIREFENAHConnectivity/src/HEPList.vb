' Registers a COM command that hosts a combo box as an ArcMap toolbar control. OnCreate stores the
' application hook, publishes this command's form instance in the shared
' ApConfigLANVANEX.FRM_HEPLIST and calls init on it. hWnd and OnFocus read that shared field, so
' they depend on OnCreate having run first. OnFocus passes the framework's completion notifier to
' the form, whose selection handler signals completion.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApFramework

<ComClass(HEPList.ClassId, HEPList.InterfaceId, HEPList.EventsId)> _
Public Class HEPList
    Inherits BaseCommand
    Implements IToolControl

#Region "COM GUIDs"
    Public Const ClassId As String = "a772dbba-544e-4eac-9188-01c9e7d86be7"
    Public Const InterfaceId As String = "4484c2b4-339f-4a00-9425-33b658b234ee"
    Public Const EventsId As String = "258e13a1-8eb1-4e92-a152-b1e4b91b6b3e"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_apConfigLANVANEX As ApConfigLANVANEX
    Private m_helpTopic As String
    Private m_progMgr As ApFramework.ApProgworkMgr
    Private m_StructureListForm As frmHEPList = New frmHEPList

    Public Sub New()
        MyBase.New()
    End Sub

    Public ReadOnly Property hWnd() As Integer Implements IToolControl.hWnd
        Get
            ' Reading the form's Handle forces its window to be created before the combo box
            ' handle is taken. The returned value is discarded.
            ApConfigLANVANEX.FRM_HEPLIST.Handle.ToInt32()
            ' The combo box's own handle is returned, so the combo, not the whole form, is what
            ' the toolbar shows.
            Return ApConfigLANVANEX.FRM_HEPLIST.cboHEP.Handle.ToInt32()
        End Get
    End Property

    Public Function OnDrop(ByVal barType As esriCmdBarType) As Boolean Implements IToolControl.OnDrop
    End Function

    Public Sub OnFocus(ByVal complete As ICompletionNotify) Implements IToolControl.OnFocus
        ' cboHEP_SelectedIndexChanged calls SetComplete on this notifier after switching the
        ' current tool.
        ApConfigLANVANEX.FRM_HEPLIST.pComplete = complete
    End Sub

    Public Overrides Sub OnClick()
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        ApConfigLANVANEX.FRM_HEPLIST = m_StructureListForm
        ApConfigLANVANEX.FRM_HEPLIST.init()
        m_category = "AHConnectivity"
        m_caption = "Select HEP"
        m_message = "Select HEP"
        m_name = m_category & "_" & m_caption
        m_toolTip = "Select HEP"
        m_helpFile = ""
    End Sub

End Class
