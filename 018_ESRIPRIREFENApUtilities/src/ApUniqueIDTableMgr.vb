' An ArcMap command that opens a form for managing unique ID control tables. Registration adds the
' class to the ArcMap commands category. OnCreate keeps the application hook and enables the
' command only inside ArcMap. OnClick finds the framework extension, replaces any form it opened
' before, and passes the form the application, the extension and a collection holding a help path
' and a title.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Windows.Forms
Imports System.IO
Imports System.Collections.Generic

Imports ESRI.ArcGIS.ArcCatalog
Imports ESRI.ArcGIS.ArcCatalogUI
Imports ESRI.ArcGIS.ArcMap
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt

<ComClass(ApUniqueIDTableMgr.ClassId, ApUniqueIDTableMgr.InterfaceId, ApUniqueIDTableMgr.EventsId), _
 ProgId("ESRI.PRIREFEN.ApUtilities.ApUniqueIDTableMgr")> _
Public NotInheritable Class ApUniqueIDTableMgr

    Inherits BaseCommand

#Region "Class constants"
    ''' <summary>
    ''' These GUIDs define the COM identity of the class, its interface and its events, so changing
    ''' one makes it a different component to anything already registered.
    ''' </summary>
    Public Const ClassId As String = "7205119e-5605-4862-b770-f701fbbb90e2"
    Public Const InterfaceId As String = "64b4893e-2cc3-4303-a97c-9a0a9029471b"
    Public Const EventsId As String = "6bb18eac-c19e-4bea-91a8-7e14b7f15cdb"


#End Region

    '   #Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces in the format string give literal braces, so the key ends in the type's
        ' GUID wrapped in braces under CLSID.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

    '#End Region
    Private m_pApp As IApplication
    ''' <summary>
    ''' Holds the form from the last click, so the next click can close it before opening a new one.
    ''' </summary>
    Private pForm As frmHydroID

    Public Sub New()
        MyBase.New()

        m_category = "ApUtilities" 'localizable text 
        m_caption = "UniqueID Tables Manager..."  'localizable text 
        m_message = "UniqueID Tables Manager..." 'localizable text 
        m_toolTip = "Manage UniqueID control tables" 'localizable text 
        m_name = "ESRI.PRIREFEN.ApUtilities.ApUniqueIDTableMgr"

    End Sub


    'Overrides 
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With a null hook, m_pApp stays Nothing and the enabled state keeps whatever the base
        ' class set.
        If hook Is Nothing = False Then
            m_pApp = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim pUID As UID
        pUID = New UID
        Try
            pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            Dim pProgWork As ApProgworkMgr
            ' This returns Nothing when the extension is not loaded, which is checked next.
            pProgWork = m_pApp.FindExtensionByCLSID(pUID)

            If pProgWork Is Nothing Then
                MsgBox("ESRI.PRIREFEN.ApFramework.ApProgWorkMgr is not loaded.")
                ' Skips straight to the end of the method without building the form.
                GoTo QuitNow
            End If


            If pForm Is Nothing = False Then
                pForm.Close()
                pForm = Nothing
            End If

            pForm = New frmHydroID
            Dim pColl As ESRI.PRIREFEN.ApFramework.dCollection
            pColl = New ESRI.PRIREFEN.ApFramework.dCollection

            Dim strSplit() As String = Nothing
            Dim path As String
            ' When the parser reports at least one piece, only the first piece is used as the help
            ' name.
            If ApConfigBasic.StringParser(Me.Caption, ".", strSplit) > 0 Then
                path = strSplit(0)
            Else
                path = Me.Caption
            End If


            ' For example, a path of "UniqueID Tables Manager" becomes
            ' "::/ARCHYDRO_rtf/UniqueID_Tables_Manager".
            path = "::/ARCHYDRO_rtf/" & Replace(Trim(path), " ", "_")
            ' Each value is paired with a resource string from the extension, and init gives this
            ' collection to the form.
            pColl.Add(path, pProgWork.GetResString(ApKeyConstants.E_HelpTopic))

            pColl.Add("List Maps", pProgWork.GetResString(ApKeyConstants.E_Title))

            pForm.init(m_pApp, pProgWork, pColl)
            pForm.Show()

        Catch ex As Exception
            MsgBox(Me.GetType.ToString & ", " & ex.Message)
        End Try

' Jump target that ends the method when the extension is missing.
QuitNow:
    End Sub

End Class
