' Registers an ArcMap command that creates the framework's unique ID table and layer key table.
' OnCreate keeps the application and enables the command only when the host is ArcMap. OnClick
' takes the shared ApProgworkMgr, finds the workspace of the first top-level feature layer in the
' focus map and asks the manager to create both tables there, reporting the result in a message
' box.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' The Additional Utilities menu's "Create UniqueID Tables": the framework's unique ID table and layer key table
''' (ApProgworkMgr.CreateUniqueIdTables) in the workspace of the focus map's first feature layer.
''' </summary>
<ComClass(ApCreateIDTables.ClassId, ApCreateIDTables.InterfaceId, ApCreateIDTables.EventsId), _
 ProgId("ESRI.PRIREFEN.ApUtilities.ApCreateIDTables")> _
Public NotInheritable Class ApCreateIDTables
    Inherits BaseCommand

#Region "Class constants"
    ''' <summary>
    ''' These GUIDs are the command's COM identity; changing them makes earlier registrations and
    ''' saved customizations point to a different class.
    ''' </summary>
    Public Const ClassId As String = "f167e1cd-5f53-411f-85c4-8437f616c286"
    Public Const InterfaceId As String = "310cc89c-53ca-416d-85f9-ded7379269de"
    Public Const EventsId As String = "4d974e53-047d-4301-b9c9-bec221dd85ad"
#End Region

    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Registers the class under the ArcMap commands category, so it can be added from the
        ' Customize dialog.
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Private m_pApp As IApplication

    Public Sub New()
        MyBase.New()
        m_category = "ApUtilities"
        m_caption = "Create UniqueID Tables"
        m_message = "Create the UniqueID control tables"
        m_toolTip = "Create the UniqueID control tables in the workspace of the first feature layer"
        m_name = "ESRI.PRIREFEN.ApUtilities.ApCreateIDTables"
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_pApp = hook
            ' The command stays disabled in any host that is not ArcMap.
            m_enabled = TypeOf hook Is IMxApplication
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try
            Dim pProgWork As ApProgworkMgr = ApConfigWork.apProgMgr
            ' Without a loaded manager the tables cannot be created, so the command stops with a
            ' message.
            If pProgWork Is Nothing Then
                MsgBox("ESRI.PRIREFEN.ApFramework.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If
            Dim pMap As IMap = CType(m_pApp.Document, IMxDocument).FocusMap
            Dim pWorkspace As IWorkspace = Nothing
            ' Only top-level layers are checked, so a feature layer inside a group layer is not
            ' found.
            For i As Integer = 0 To pMap.LayerCount - 1
                If TypeOf pMap.Layer(i) Is IFeatureLayer Then
                    pWorkspace = CType(CType(pMap.Layer(i), IFeatureLayer).FeatureClass, IDataset).Workspace
                    Exit For
                End If
            Next
            If pWorkspace Is Nothing Then
                MsgBox("There is no feature layer in the map: the UniqueID tables are created in its workspace.", MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            ' Any exception raised while the tables are created falls through to the generic
            ' message in the Catch.
            pProgWork.CreateUniqueIdTables(pWorkspace, ApConfigWork.C_HYDROIDTABLENAME, ApConfigWork.C_LAYERKEYTABLENAME, "LAYERKEY", "HYDROID", "LAYERNAME")
            MsgBox(ApConfigWork.C_HYDROIDTABLENAME & " and " & ApConfigWork.C_LAYERKEYTABLENAME & " are in " & pWorkspace.PathName, MsgBoxStyle.Information, m_caption)
        Catch ex As Exception
            MsgBox(Me.GetType.ToString & ", " & ex.Message)
        End Try
    End Sub

End Class
