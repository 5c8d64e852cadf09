' An ArcMap command that asks for a name and adds a new map frame to the open document through the
' utility object of the ApProgWorkMgr extension, unless a map element with that name already
' exists. OnCreate keeps the application hook and enables the command only inside ArcMap. OnClick
' reads the current document from that hook, so it relies on OnCreate having received a non-null
' hook first. The shared registration functions add the class to, or remove it from, the ArcMap
' commands category under its CLSID key.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto

<ComClass(ApAddNewMap.ClassId, ApAddNewMap.InterfaceId, ApAddNewMap.EventsId)>
<ProgId("ESRI.PRIREFEN.ApUtilities.ApAddNewMap")>
Public NotInheritable Class ApAddNewMap
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "05317db7-13e1-43f9-87da-ed9396c6a742"
    Public Const InterfaceId As String = "73bee2a6-ac1c-432a-855d-372101babf0e"
    Public Const EventsId As String = "44660239-45f3-424a-a8c1-8c4186ffb78f"
#End Region
    ''' <summary>
    ''' Set only in OnCreate when the hook is not Nothing; if it is still Nothing, the first line of
    ''' OnClick throws and the catch handler reports it.
    ''' </summary>
    Dim m_pApp As IApplication

    ''' <summary>
    ''' Re-read from the application on every click, so it follows whichever document is open at
    ''' that moment.
    ''' </summary>
    Dim m_pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)>
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)>
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are escapes for literal braces, so a type GUID g gives the key
        ' HKEY_CLASSES_ROOT\CLSID\{g}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Registering under this category is what lets ArcMap list the class among its commands.
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    Public Sub New()
        MyBase.New()
        m_category = "ApUtilities" 'localizable text
        m_caption = "Add New Map" 'localizable text
        m_message = "Add a new map" 'localizable text
        m_toolTip = "Create a New Mapframe." 'localizable text
        m_name = "ApAddNewMap" 'unique id, non-localizable


    End Sub

    ''' <summary>
    ''' When the hook is Nothing, neither the application field nor m_enabled is set here.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_pApp = CType(hook, ESRI.ArcGIS.Framework.IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()

        Try
            m_pMxDoc = m_pApp.Document

            Dim mapname As String

            Dim ApProg As ESRI.ArcGIS.esriSystem.UID
            ApProg = New ESRI.ArcGIS.esriSystem.UID
            ApProg.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            Dim pApFramework As ApFramework.ApProgworkMgr
            ' The extension is looked up by the UID holding its ProgID; a result of Nothing means
            ' it is not loaded, and the click stops with a message.
            pApFramework = CType(m_pApp.FindExtensionByCLSID(ApProg), ApFramework.ApProgworkMgr)
            If pApFramework Is Nothing Then
                MsgBox("ESRI.PRIREFEN.ApFramework.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If


            ' InputBox returns an empty string on Cancel or a cleared field, so the check below
            ' turns both into a no-op.
            mapname = InputBox("Mapname", "", "MapName")
            If mapname <> "" Then
                ''GETS MAP NAMES
                If pApFramework.pUtils.ElementNameExist(m_pMxDoc, mapname) = True Then
                    Dim myMsg As String
                    Dim mapNames As String

                    myMsg = mapname & " already exists."
                    ' Listing the existing names lets the user pick one that does not collide.
                    mapNames = pApFramework.pUtils.GetMapElementNames(m_pMxDoc)
                    MsgBox(myMsg & vbCrLf & "The existing maps are: " & vbCrLf & mapNames)
                Else
                    'CREATES A NEW MAP
                    Dim newMapName As String
                    newMapName = mapname
                    ' The name the user typed is passed in both name positions.
                    pApFramework.pUtils.CreateMap(m_pMxDoc, newMapName, True, mapname)

                End If

            End If

        Catch ex As Exception
            ' Any failure along the click path, including a missing document, is shown with the
            ' command's caption.
            ApFramework.ApConfigG.ShowMessage(ex.Message, Caption, MessageBoxButtons.OK)
        End Try
    End Sub
End Class
