' Puts a combo box for choosing the ICPR link type onto an ArcMap toolbar as a tool control. The
' combo box lives on a frmICPRLinkList that each instance creates. OnCreate publishes that form
' through the shared ApConfigGeoICPR.FRM_ICPRLINKLIST, loading the ArcHydroTools.xml configuration
' first if it is not yet loaded. hWnd and OnFocus then read the shared form, so they depend on
' OnCreate having filled it. Because the slot is shared, every caller sees the form of the most
' recently created instance.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster



<ComClass(ICPRLinkList.ClassId, ICPRLinkList.InterfaceId, ICPRLinkList.EventsId)> _
Public Class ICPRLinkList
    Inherits BaseCommand
    Implements IToolControl

    Public Const ClassId As String = "3d2197cf-a0fb-496e-934e-7b9b85afc7d0"
    Public Const InterfaceId As String = "eb09e4ab-e053-452f-8d63-938132d1c483"
    Public Const EventsId As String = "17bc97cd-46e6-412a-a5fe-75cb5b52c367"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView

    Private m_configGeoICPR As ApConfigGeoICPR
    Private m_helpTopic As String
    Private m_progMgr As ApProgworkMgr

    <System.Runtime.InteropServices.ComRegisterFunctionAttribute()> _
   Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
    '''-------------------------------------------------------------------------------------------------
    ''' <summary>   Constructor. </summary>
    '''-------------------------------------------------------------------------------------------------

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' ArcMap embeds the window whose handle is returned here, so only the form's combo box shows
    ''' on the toolbar, not the whole form.
    ''' </summary>
    Public ReadOnly Property hWnd() As Integer Implements IToolControl.hWnd
        Get
            ApConfigGeoICPR.FRM_ICPRLINKLIST.Handle.ToInt32()
            Return ApConfigGeoICPR.FRM_ICPRLINKLIST.cboICPRLink.Handle.ToInt32()

        End Get
    End Property

    Public Function OnDrop(ByVal barType As ESRI.ArcGIS.SystemUI.esriCmdBarType) As Boolean Implements IToolControl.OnDrop

    End Function

    Public Sub OnFocus(ByVal complete As ESRI.ArcGIS.SystemUI.ICompletionNotify) Implements IToolControl.OnFocus
        ' Keeps ArcMap's completion callback on the shared form; ICompletionNotify is how a tool
        ' control tells ArcMap that its focus session has ended.
        ApConfigGeoICPR.FRM_ICPRLINKLIST.pComplete = complete
    End Sub

    Private m_ICPRLinkListForm As New frmICPRLinkList
    Public Overrides Sub OnClick()
    End Sub

    Overloads Overrides Sub OnCreate(ByVal hook As Object)
        Try
            m_app = hook
            ApConfigGeoICPR.FRM_ICPRLINKLIST = m_ICPRLinkListForm
            ' The configuration is loaded only when no earlier command has loaded it already.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", 0, "")
            End If
            ApConfigGeoICPR.FRM_ICPRLINKLIST.init()
            m_category = "GeoICPR"                                'localizable text
            m_caption = "Select ICPR Link Type"                        'localizable text 
            m_message = "Select ICPR Link Type"                        'localizable text
            ' This yields "GeoICPR_Select ICPR Link Type".
            m_name = m_category & "_" & m_caption   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
            m_toolTip = "Select ICPR Link Type"               'localizable text
            m_helpFile = ""

        Catch ex As Exception
            ' ToString shows the exception type and message together with the stack trace.
            MsgBox(ex.ToString)
        End Try

    End Sub


End Class
