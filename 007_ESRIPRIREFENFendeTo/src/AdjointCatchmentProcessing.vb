' An ArcMap command that opens the Arc Hydro AdjointCatchment geoprocessing tool in a modal
' dialog, with its inputs filled in with three layer names. It then records those layers in a
' configuration file when the user confirms. OnCreate keeps the application hook, and OnClick
' relies on it for every later step. OnClick checks that the document is saved and that Spatial
' Analyst is licensed, finds the tool through the ArcToolbox extension, and validates and runs it.
' On OK it copies the layer configuration nodes for the current map. The registration functions
' add or remove the class in the ArcMap command category of the registry.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices

Imports System.Drawing
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports System.Collections.Generic

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' Summary description for AdjointCatchmentProcessing.
''' </summary>
<ComClass(AdjointCatchmentProcessing.ClassId, AdjointCatchmentProcessing.InterfaceId, AdjointCatchmentProcessing.EventsId), _
 ProgId("ESRI.PRIREFEN.FendeTo.AdjointCatchmentProcessing")> _
Public NotInheritable Class AdjointCatchmentProcessing
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These identifiers are fixed for COM, and the registration functions build their registry key
    ''' from the class GUID.
    ''' </summary>
    Public Const ClassId As String = "3b51322d-0e2f-47c7-81da-0faa11b9156a"
    Public Const InterfaceId As String = "17c6a115-ea9e-4728-bf82-1274f44a9722"
    Public Const EventsId As String = "5534bc07-c132-41a0-bbdc-5042459feeb9"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces, so the key has the form
        ' HKEY_CLASSES_ROOT\CLSID\{3b51322d-0e2f-47c7-81da-0faa11b9156a}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Private m_application As IApplication

    Public Sub New()
        MyBase.New()
        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Adjoint Catchment Processing"
        m_message = m_caption
        m_toolTip = m_caption
        ' For example, "GARNEMEX-GeoHMS_Adjoint Catchment Processing".
        m_name = m_category & "_" & m_caption
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The cast comes before the ArcMap check, so the hook must implement IApplication even
            ' in applications where the command ends up disabled.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    Public Overrides Sub OnClick()
        Dim strMsg As String
        Dim pGPTool As ESRI.ArcGIS.Geoprocessing.IGPTool
        Dim pGPToolCmdHelper As ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper2
        Dim aParameterNames As List(Of String)
        Dim pInputVariables As ESRI.ArcGIS.esriSystem.IArray
        Dim strCurrentOutput As String
        Dim aToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox
        Dim pArcToolboxExt As IArcToolboxExtension
        Dim pExtentionUID As UID
        Dim excpt As Exception
        Dim pMap As IMap
        Dim pMapName As String

        Try
            ' Nothing further runs on an unsaved document; the message asks the user to add
            ' projected data and save first.
            If (Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", "", True)) Then
                strMsg = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(strMsg, vbInformation, m_caption)
                Exit Sub
            End If

            ' An empty message means the license check passed. VB compares Nothing as equal to "",
            ' so a message left unset also lets processing continue.
            RasterHelper.CheckSpatialAnalystLicense(strMsg)
            If strMsg <> "" Then
                MsgBox(strMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            '*******************************************************
            'Connect to the Arc Toolbox Extension.
            pExtentionUID = New ESRI.ArcGIS.esriSystem.UIDClass
            pExtentionUID.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            ' The ArcToolbox extension is looked up by its ProgID string, and tool lookup goes
            ' through it.
            pArcToolboxExt = CType(m_application.FindExtensionByCLSID(pExtentionUID), IArcToolboxExtension)

            'Get the ArcToolbox associated with this ArcToolboxExtension.
            aToolbox = pArcToolboxExt.ArcToolbox

            pGPTool = Nothing
            ' Any error from the name lookup is caught here, so a missing tool always reaches the
            ' single user message below.
            Try
                pGPTool = aToolbox.GetToolbyNameString("AdjointCatchment_archydro")
            Catch ex As Exception
                excpt = ex
            End Try

            If pGPTool Is Nothing Then
                MsgBox("AdjointCatchment tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Exit Sub
            End If

            '**********************************************
            'run Adjoint Catchment Processing
            pGPToolCmdHelper = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelper
            pGPToolCmdHelper.SetTool(pGPTool)

            ' The same list supplies the tool's input values and, after OK, the names whose
            ' configuration nodes are copied, so the two always match.
            aParameterNames = New List(Of String)
            aParameterNames.Add("Catchment")
            aParameterNames.Add("DrainageLine")
            aParameterNames.Add("AdjointCatchment")

            pInputVariables = New ESRI.ArcGIS.esriSystem.Array
            For Each strCurrentOutput In aParameterNames
                pInputVariables.Add(strCurrentOutput)
            Next

            ' Validation runs on the prefilled names before the dialog opens.
            pGPTool.Validate(pInputVariables, False, Nothing)

            Dim lRC As Boolean = True
            ' lRC is passed by reference and set by the dialog; True means the user pressed OK,
            ' and anything else skips saving the configuration.
            pGPToolCmdHelper.InvokeModal(m_application.hWnd, pInputVariables, lRC, Nothing)

            If lRC Then 'OK button
                'Save command parameters to the config file
                ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
                Dim sLayerConfigNodeName As String
                sLayerConfigNodeName = ApConfig.ConfigNodeName("BrinoDor.xml")
                ' When the config file names no node, the copy falls back to the GeoHMSConfig node
                ' name.
                If sLayerConfigNodeName = "" Then sLayerConfigNodeName = "GeoHMSConfig"
                ' The map name comes from the program manager, not from m_application, and keys
                ' the copied configuration nodes.
                pMap = ApConfigWork.pApProgMgr.pMap
                pMapName = pMap.Name
                HMSConfig.CopyApLayerConfigNodes(aParameterNames, pMapName, HMSConfig.C_HydroConfigNodeName, sLayerConfigNodeName, True)
            End If

        Catch ex As Exception
            ' Any other failure during the run is shown as the full exception text rather than
            ' being rethrown to ArcMap.
            MsgBox(ex.ToString)
        End Try
    End Sub

End Class
