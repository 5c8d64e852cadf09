' Adds an ArcMap command that runs a catchment polygon processing geoprocessing tool through its
' modal dialog and, if the user completes it, copies layer configuration for the outputs it names.
' OnCreate stores the host application and enables the command only in ArcMap. OnClick checks in
' order that the document is saved, that a Spatial Analyst license is available and that the tool
' exists in ArcToolbox, and any failed check ends the click with a message. The two names in
' listOutputVectors are used for validation, the dialog and the config copy. Any exception is
' shown as its full exception text.
Imports System.Collections.Generic
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst

<ComClass(CatchmentPolygonProcessing.ClassId, CatchmentPolygonProcessing.InterfaceId, CatchmentPolygonProcessing.EventsId), _
 ProgId("ESRI.PRIREFEN.FendeTo.CatchmentPolygonProcessing")> _
Public NotInheritable Class CatchmentPolygonProcessing
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "4356a296-98a3-490b-be0a-ad74e7d5b787"
    Public Const InterfaceId As String = "68a82948-1211-4270-8197-52e4c00bd564"
    Public Const EventsId As String = "140129be-fbb6-4cb5-a542-5f42a897118a"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Formats HKEY_CLASSES_ROOT\CLSID\{class GUID} with escaped braces and registers that key
        ' in the ArcMap commands category, which is how ArcMap finds this command.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Reverses the registration above by using the same formatted key.
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    Public Sub New()
        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Catchment Polygon Processing"
        m_message = m_caption
        m_toolTip = m_caption
        ' Gives "GARNEMEX-GeoHMS_Catchment Polygon Processing".
        m_name = m_category & "_" & m_caption
    End Sub

    ''' <summary>
    ''' This is assigned only in OnCreate. If the hook was Nothing it stays Nothing, and OnClick
    ''' then fails in its extension lookup and falls into the generic Catch.
    ''' </summary>
    Private m_application As IApplication

#Region "Overridden Class Methods"
    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The hook is cast to IApplication before the ArcMap test, so a hook that does not
            ' implement IApplication throws here instead of just disabling the command.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            Dim strMsg As String

           
            ' The saved-document check comes first, so nothing else runs for an unsaved map.
            If (Not ApFramework.ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application)) Then
                strMsg = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(strMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            'Check spatial analyst license 
            Call RasterHelper.CheckSpatialAnalystLicense(strMsg)
            ' The license helper reports a problem by leaving text in strMsg. An empty string
            ' means the license is available.
            If (Not strMsg = "") Then
                MsgBox(strMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            Dim pUid As New ESRI.ArcGIS.esriSystem.UID
            pUid.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            Dim pArcToolboxExe As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension
            pArcToolboxExe = m_application.FindExtensionByCLSID(pUid)
            Dim pAToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox = pArcToolboxExe.ArcToolbox

            Dim pGPTool1 As ESRI.ArcGIS.Geoprocessing.IGPTool
            Try
                ' An exception from the name lookup is ignored on purpose. It leaves pGPTool1 as
                ' Nothing, so the user gets the "tool not found" message.
                pGPTool1 = pAToolbox.GetToolbyNameString(C_TOOL_CATCHMENT_POLY_PROCESSING & "_" & DataType.DATA_ARCHYDRO)
            Catch ex As Exception
            End Try

            'Check if the tool exists
            If (pGPTool1 Is Nothing) Then
                MsgBox(C_TOOL_CATCHMENT_POLY_PROCESSING & " tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Exit Sub
            End If

            'Create the helper
            Dim pToolHelper1 As ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper2
            pToolHelper1 = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelper
            pToolHelper1.SetTool(pGPTool1)

            'Validate the GP tool first to initiate all the default values
            Dim listOutputVectors As List(Of String) = New List(Of String)()
            ' The catchment feature name and the catchment grid are both passed to the tool and
            ' later to the config copy, so the two uses stay in step through this single list.
            listOutputVectors.Add(C_CATCHMENT_FEATURE_NAME)
            listOutputVectors.Add(C_FILE_CATCHMENT_GRID)

            Dim pArray As IArray = New ESRI.ArcGIS.esriSystem.Array()
            For Each outputVector As String In listOutputVectors
                pArray.Add(outputVector)
            Next

            ' Validating the array before the dialog opens fills in the tool's defaults for these
            ' parameters.
            pGPTool1.Validate(pArray, False, Nothing)

            ' Open the dialog for user to change the parameter values
            Dim succeeded As Boolean = True
            ' The dialog is modal over the ArcMap window, and the code waits until it closes. The
            ' helper then sets succeeded by reference.
            pToolHelper1.InvokeModal(m_application.hWnd, pArray, succeeded, Nothing)

            If (succeeded) Then
                'copy the required config nodes as layer config nodes
                Call ApConfig.initConfig(ApDbVer6.C_ApDefConFileName, False, C_ApConfigNode_prefix, 0, "")
                Dim gnode As String = ApConfig.ConfigNodeName(ApDbVer6.C_ApDefConFileName)

                ' An empty node name is replaced with C_ApConfigNode_Default before the copy.
                If (gnode = "") Then gnode = C_ApConfigNode_Default
                Dim pMap As ESRI.ArcGIS.Carto.IMap = ApConfigWork.pApProgMgr.pMap
                Dim mapName As String
                mapName = pMap.Name

                'Copy the ArcHydro Config nodes as Layer Config Nodes
                Call HMSConfig.CopyApLayerConfigNodes(listOutputVectors, mapName, HMSConfig.C_HydroConfigNodeName, gnode, True)
               
            End If

        Catch ex As Exception
            ' Reports any exception from the checks, the lookup, the dialog or the config copy as
            ' its full text.
            MsgBox(ex.ToString())
        End Try
    End Sub


#End Region
End Class
