' Hosts a list of HEP layers on an ArcMap command bar by exposing the combo box of a
' frmHEPLayersList form as a tool control. The constructor builds the form. OnCreate publishes it
' through ApConfigLANVANEX.FRM_HEPLAYERSLIST and fills it. hWnd and OnFocus reach the form only
' through that reference, so they rely on OnCreate having run first.
Imports System.ComponentModel
Imports System.Data.OleDb

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework

Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Editor

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueID

''' <summary>
''' The three GUIDs register the class, its interface and its events for COM, and they must stay
''' equal to the constants below.
''' </summary>
<ComClass("6761017c-f9de-48af-bd87-553aced1b27c", "a5fc1750-300e-434e-a9de-9c8be926578d", "ddd09aab-4519-48bc-bc93-1f42df8de9d5")> _
Public Class HEPLayersList

    Inherits BaseCommand
    Implements IToolControl

    Public Const ClassId As String = "6761017c-f9de-48af-bd87-553aced1b27c"
    Public Const InterfaceId As String = "a5fc1750-300e-434e-a9de-9c8be926578d"
    Public Const EventsId As String = "ddd09aab-4519-48bc-bc93-1f42df8de9d5"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private apConfigLANVANEX As ApConfigLANVANEX
    Private m_helpTopic As String

    Private m_progMgr As ApProgworkMgr

    Private m_HEPLayersListForm As frmHEPLayersList

    Public Sub New()

        m_HEPLayersListForm = New frmHEPLayersList()

    End Sub

#Region "IToolControl Members"
    Public ReadOnly Property hWnd As Integer Implements IToolControl.hWnd

        Get
            ' The value is discarded, but reading Handle makes WinForms create the form's window
            ' if it does not exist yet, before the combo box handle is taken.
            ApConfigLANVANEX.FRM_HEPLAYERSLIST.Handle.ToInt32()
            Return ApConfigLANVANEX.FRM_HEPLAYERSLIST.cboHEPLayers.Handle.ToInt32()
        End Get
    End Property

    Public Function OnDrop(ByVal barType As esriCmdBarType) As Boolean Implements IToolControl.OnDrop

    End Function
    Public Sub OnFocus(ByVal complete As ESRI.ArcGIS.SystemUI.ICompletionNotify) Implements IToolControl.OnFocus
        ' Each time the control gets focus, the completion object kept in the form's pComplete
        ' field is replaced.
        ApConfigLANVANEX.FRM_HEPLAYERSLIST.pComplete = complete
    End Sub
#End Region

    Public Overrides Sub OnClick()

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = DirectCast(hook, IApplication)

        ApConfigLANVANEX.FRM_HEPLAYERSLIST = m_HEPLayersListForm
        ApConfigLANVANEX.FRM_HEPLAYERSLIST.init()

        MyBase.m_category = "AHConnectivity"
        MyBase.m_caption = "Select main HEP Layer for deletion"
        MyBase.m_message = "Select main HEP Layer for deletion"
        ' With the values above this gives "AHConnectivity_Select main HEP Layer for deletion".
        MyBase.m_name = m_category & "_" & m_caption
        MyBase.m_toolTip = "Select main HEP Layer for deletion"
        MyBase.m_helpFile = ""

    End Sub
End Class
