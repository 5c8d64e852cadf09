' Registers a COM-visible ArcMap command. When the command is created it finds a dockable window
' by a fixed identifier and docks it hidden. When clicked it prepares two geodatabase workspaces,
' passes them to the window's form and then shows the window. OnCreate must run before OnClick,
' because OnClick relies on the application, document and dockable window that OnCreate stores.
' Errors are caught and reported in message boxes instead of being thrown to the host.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
'------------------------------------------------------------------------------
'  Description: Esri commands added to a toolbar must provide a name, category, message,
' Tooltip and a Bitmap (icon) by overriding properties of the BaseCommand Class.
' It can also perform the command action by overriding the OnClick method.
' This assembly is registered for COM.
'------------------------------------------------------------------------------
<ComClass(GLMain.ClassId, GLMain.InterfaceId, GLMain.EventsId), ProgId("ESRI.PRIREFEN.GRAIPLite.GLMain")> _
Public Class GLMain
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' these GUIDS provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "fe365cd2-832f-45c6-aee0-53161d9e65e2"
    Public Const InterfaceId As String = "a0efdc2f-8625-4845-bba5-cd0faed7814a"
    Public Const EventsId As String = "5fee08fd-9b51-4df8-9630-03f60a2f4394"
#End Region
    Dim m_app As ESRI.ArcGIS.Framework.IApplication
    Dim m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeView As IActiveView
    Dim m_mouseCursor As IMouseCursor
    ''' <summary>
    ''' Set in OnCreate from the hook; OnClick reads the form from m_pDockWin.UserData.
    ''' </summary>
    Dim m_pDockWinMgr As IDockableWindowManager
    Dim m_pDockWin As IDockableWindow

    ''' <summary>
    ''' The base command reads these fields for its toolbar display, so all four display strings
    ''' share one value.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try
            m_caption = "GRAIPLite"
            m_message = "GRAIPLite"
            m_toolTip = "GRAIPLite"
            m_name = "GRAIPLite"

        Catch ex As Exception
            MsgBox("New GL Main error ")

        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        '--------------------------------
        Try
            ' Any other hook leaves m_app unset, so a later OnClick fails on m_app.Document and
            ' the outer handler reports an activation failure.
            If TypeOf hook Is IMxApplication Then
                ' The same hook object is used as both the window manager and the application;
                ' Option Strict Off allows these implicit conversions.
                m_pDockWinMgr = hook
                m_app = hook
                m_doc = CType(m_app.Document, IMxDocument)

                Dim pUID As UID
                pUID = New UID()
                Dim docWinID As String

                docWinID = "{c1f1d4f2-3e18-4bed-b9d9-f06c9b5b27b4}"
                pUID.Value = docWinID

                m_pDockWin = m_pDockWinMgr.GetDockableWindow(pUID)
                ' Docked as a tab but kept hidden; OnClick shows it only after the form has
                ' initialised.
                m_pDockWin.Dock(esriDockFlags.esriDockTabbed)
                m_pDockWin.Show(False)


            End If
        Catch ex As Exception
            MsgBox("GLMain creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try

    End Sub

    Public Overrides Sub OnClick()

        Dim sErr As String
        Dim bCreated As Boolean
        Dim sError As String

        Try
            '
            ' GL main
            '
            '
            m_doc = m_app.Document
            ' The focus map is read again on each click so the command follows whichever document
            ' is currently open; the IMap is converted implicitly to IActiveView.
            m_map = m_doc.FocusMap
            m_activeView = m_map

            m_mouseCursor = New MouseCursor

            'error trap in case component(s) are missing

            Try
                ' If the framework is not loaded, or the document has not been saved, the click
                ' ends with no further action. A saved document is needed because the working
                ' geodatabase path is derived from the map document's path.
                If ApFrameworkLoaded(m_app, False, Me.GetType().ToString()) Then
                    If Not XMLLoaded("ArcHydroTools.xml") Then
                        initConfig("ArcHydroTools.xml", True, "Ap", ProgDebugLevel, "")
                    End If
                    If apProgMgr.pUtils.IsDocumentSaved(m_app, "", m_caption, False) = False Then
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If

                'step 2 set name
                ConfigNodeName = apProgMgr.LoadXml(AppPath() & "ArcHydroTools.xml")
                ' Bit 2 of the debug level turns on this log line, so level 3 logs (3 And 2 = 2)
                ' and level 1 does not (1 And 2 = 0).
                If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                    Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
                End If

                Dim ws As IWorkspace
                Dim sAdminDB As String = pApProgMgr.GetFunctionParam(ConfigNodeName, _
                   "GRAIPLite", "AdminDatabase", "", "")
                ' An empty setting falls back to a default admin geodatabase under AppPath. A
                ' value without a colon, such as "Admin.gdb", is treated as relative and becomes
                ' AppPath() & "Admin.gdb". A value like "D:\Data\Admin.gdb" is used as given.
                If sAdminDB = "" OrElse Not sAdminDB.Contains(":") Then
                    If sAdminDB = "" Then
                        sAdminDB = AppPath() & "GRAIPLiteAdmin.gdb"
                    Else
                        sAdminDB = AppPath() & sAdminDB
                    End If
                End If
                ws = CType(pApProgMgr.pUtils.OpenFeatureWorkspace(sAdminDB), IWorkspace)

                ' check if workspace is open. If not, try a fall back option.
                If ws Is Nothing Then
                    Try
                        ' This fallback location is tried only when the configured path did not
                        ' open; an error here is swallowed and ws stays Nothing.
                        ws = CType(pApProgMgr.pUtils.OpenFeatureWorkspace("C:\Program Files (x86)\ESRI\GRAIPLite\Bin\GRAIPLiteAdmin.gdb"), IWorkspace)
                    Catch exOpen As Exception
                    End Try
                End If


                apProgMgr.VerifyTargetLocation(apProgMgr.enumProgMode.Vector, ConfigNodeName, "")

                Dim sVectorLocation As String = apProgMgr.GetVectorLocation(ConfigNodeName, "")

                '
                ' Creating work geodatabase
                '
                Dim sFullMxdName As String = apProgMgr.pUtils.GetMxdFullName(pApp)
                Dim LocationSeparator As String = ".gdb"
                Dim LocationFileName As String = ""
                Dim wsWork As IWorkspace

                ' The suffix of the configured location decides between a personal (.mdb) and a
                ' file (.gdb) geodatabase. Either way the working path is the map document's path,
                ' lowercased, with ".mxd" swapped for the suffix. For example, "C:\Maps\Site.mxd"
                ' becomes "c:\maps\site.gdb". Configuration is rewritten only when this path
                ' differs, ignoring case, from the stored one.
                If sVectorLocation.ToUpper().EndsWith(".MDB") Then
                    LocationSeparator = ".mdb"
                    LocationFileName = Replace(sFullMxdName.ToLower, ".mxd", LocationSeparator)
                    If LocationFileName.ToLower <> sVectorLocation.ToLower Then
                        sVectorLocation = LocationFileName
                        Call apProgMgr.SetVectorLocation(ConfigNodeName, sVectorLocation, "")
                    End If
                    ' The existing database is opened first; it is created in the same folder only
                    ' when opening returns Nothing. bCreated reports whether creation happened.
                    wsWork = pApProgMgr.pUtils.OpenAccessWorkSpace(sVectorLocation, 0)
                    If wsWork Is Nothing Then
                        wsWork = pApProgMgr.pUtils.CreateMDBWorkSpace(System.IO.Path.GetFileName(sVectorLocation), bCreated, System.IO.Path.GetDirectoryName(sVectorLocation))
                    End If
                Else
                    LocationSeparator = ".gdb"
                    LocationFileName = Replace(sFullMxdName.ToLower, ".mxd", LocationSeparator)
                    If LocationFileName.ToLower <> sVectorLocation.ToLower Then
                        sVectorLocation = LocationFileName
                        Call apProgMgr.SetVectorLocation(ConfigNodeName, sVectorLocation, "")
                    End If
                    wsWork = CType(apProgMgr.pUtils.Try2OpenOrCreateFileGDB(System.IO.Path.GetDirectoryName(sVectorLocation), _
                                                            System.IO.Path.GetFileName(sVectorLocation), _
                                                            apProgMgr.enumProgMode.Vector, bCreated, Nothing, True), IWorkspace)
                End If

                ' If no working workspace is available, the admin workspace already opened above
                ' is used in its place.
                If wsWork Is Nothing Then
                    wsWork = ws
                End If

                '
                ' Show dockable window....
                '
                m_frmMain = m_pDockWin.UserData

                ' The form receives both workspaces. A False result or a non-empty error text
                ' shows a critical message and stops before the window is shown.
                If Not m_frmMain Is Nothing Then
                    If Not m_frmMain.init(m_pDockWin, pApProgMgr, m_doc, ws, wsWork, sError) OrElse sError <> "" Then
                        MsgBox(sError, MsgBoxStyle.Critical, "GRAIP Lite")
                        Exit Sub
                    End If
                End If

                If Not m_frmMain Is Nothing AndAlso Not m_frmMain.Visible Then
                    m_frmMain.Show()
                End If


                ' A non-empty sErr keeps the window hidden and shows the text instead; otherwise
                ' the window is docked as a tab and shown unless it is already visible.
                If sErr <> "" Then
                    m_pDockWin.Show(False)
                    MsgBox(sErr, MsgBoxStyle.Information, "GRAIP Lite")
                Else
                    If Not m_pDockWin.IsVisible Then
                        m_pDockWin.Dock(esriDockFlags.esriDockTabbed)
                        m_pDockWin.Show(True)
                    End If
                End If

            Catch ex As Exception
                ' Errors during setup are shown as informational messages and leave the window in
                ' its current state.
                MsgBox(ex.Message, MsgBoxStyle.Information, "GRAIP Lite")
            End Try

        Catch exActivate As Exception
            MsgBox("WSMain activation failure: " & exActivate.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub
    ''' <summary>
    ''' Holds the form taken from the dockable window's UserData; OnClick reads it again on every
    ''' click.
    ''' </summary>
    Private m_frmMain As frmMain

End Class
