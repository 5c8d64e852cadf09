Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System


''' <summary>
''' Toolbar control that hosts the seed point type combo box of the shared seed point form.
''' </summary>
<ComClass(SeedPointList.ClassId, SeedPointList.InterfaceId, SeedPointList.EventsId)> _
Public Class SeedPointList
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    Implements ESRI.ArcGIS.SystemUI.IToolControl

#Region "COM GUIDs"
    Public Const ClassId As String = "588596a5-9aaa-4043-9977-a5467accb432"
    Public Const InterfaceId As String = "a469c3d1-d040-487a-9b90-1fdfe2939c03"
    Public Const EventsId As String = "4b9a3a84-ccad-42b0-8e20-6ff00a7bac8d"
#End Region
    'Private variables
    Dim m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_helpTopic As String
    Private m_progMgr As PRIREFEN.ApFramework.ApProgworkMgr


    ''' <summary>
    ''' Created with the command, but hWnd and OnFocus reach it only through
    ''' ApConfigGeoICPR.FRM_ICPRSEEDPOINTLIST, which OnCreate sets. OnCreate must therefore run
    ''' first.
    ''' </summary>
    Private m_ICPRNodeListForm As frmICPRSeedPointList = New frmICPRSeedPointList()

    Public Overloads ReadOnly Property hWnd() As Integer Implements ESRI.ArcGIS.SystemUI.IToolControl.hWnd
        Get
            ' The value is discarded. Reading the form's Handle forces its window to be
            ' created before the child combo box handle is requested.
            ApConfigGeoICPR.FRM_ICPRSEEDPOINTLIST.Handle.ToInt32()

            'Return the combo box handle to COM so that the parent application can host the tool control within a dockable window
            Return ApConfigGeoICPR.FRM_ICPRSEEDPOINTLIST.cboICPRSeedPoint.Handle.ToInt32()

        End Get
    End Property


    Public Function OnDrop(ByVal barType As ESRI.ArcGIS.SystemUI.esriCmdBarType) As Boolean Implements ESRI.ArcGIS.SystemUI.IToolControl.OnDrop
        'Called when the tool control is added to a dockable window command bar
    End Function

    ''' <summary>
    ''' Replaced on every focus change, so the form always holds the latest completion notifier.
    ''' </summary>
    Public Sub OnFocus(ByVal complete As ESRI.ArcGIS.SystemUI.ICompletionNotify) Implements ESRI.ArcGIS.SystemUI.IToolControl.OnFocus
        'Called when the tool control gains or loses focus
        ApConfigGeoICPR.FRM_ICPRSEEDPOINTLIST.pComplete = complete
    End Sub


    Public Overrides Sub OnClick()

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            m_app = hook
            Dim uid As UID
            uid = New UIDClass
            uid.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            Dim pProgNodeMgr As ApFramework.ApProgworkMgr
            ' Outside ArcMap pProgNodeMgr stays Nothing, and the shared apProgMgr is then
            ' cleared to Nothing.
            If TypeOf m_app Is IMxApplication Then
                pProgNodeMgr = m_app.FindExtensionByCLSID(uid)
            End If

            ApFramework.ApConfigWork.apProgMgr = pProgNodeMgr

            ' Must come before init() and any hWnd call, which both go through the shared
            ' field.
            ApConfigGeoICPR.FRM_ICPRSEEDPOINTLIST = m_ICPRNodeListForm

            ApConfigGeoICPR.FRM_ICPRSEEDPOINTLIST.init()

            m_category = "GeoICPR" 'localizable text
            m_caption = "Select ICPR Seed Point Type"   'localizable text
            m_message = "Select ICPR Seed Point Type"   'localizable text 
            ' Gives "GeoICPR_Select ICPR Seed Point Type".
            m_name = m_category + "_" + m_caption   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")
            m_toolTip = "Select ICPR Seed Point Type"
            m_helpFile = ""

        Catch ex As Exception
            ' Errors are shown, not rethrown. If init() fails, the caption fields below stay
            ' unset.
            MsgBox(ex.ToString)
        End Try
    End Sub




End Class
