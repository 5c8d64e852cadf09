' Registers an ArcMap command that opens the Arc Hydro BuildWalls geoprocessing tool in a modal
' dialog and then records its outputs in the project configuration. OnClick requires a saved
' document and a Spatial Analyst license, finds the tool through the ArcToolbox extension, and
' pre-fills its parameters with five layer names. When the dialog reports success, those same five
' names are copied from the hydro configuration node into the node named after the current map.
Option Strict Off
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.GeoprocessingUI

<ComClass(BuildWalls.ClassId, BuildWalls.InterfaceId, BuildWalls.EventsId), ProgId("ESRI.PRIREFEN.FendeTo.BuildWalls")> _
Public NotInheritable Class BuildWalls
	Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "110bbbaa-8bd7-4dfb-b266-2f8a5452a137"
    Public Const InterfaceId As String = "4e3d6805-f5c8-4ee5-ac9a-8c4f0a0a39c1"
    Public Const EventsId As String = "3ec2b83a-95ee-4d13-99ed-d06f1be6c9a6"
#End Region

#Region "ArcGIS Component Category Registrar generated code"
	''' <summary>
	''' COM registration adds the class to the ArcMap commands component category under its CLSID
	''' key, and unregistration removes it again.
	''' </summary>
	<ComVisible(False), ComRegisterFunction()> _
	Public Shared Sub RegisterFunction(ByVal registerType As Type)
		ArcGISCategoryRegistration(registerType)
	End Sub

	<ComVisible(False), ComUnregisterFunction()> _
	Public Shared Sub UnregisterFunction(ByVal registerType As Type)
		ArcGISCategoryUnregistration(registerType)
	End Sub

	Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
		' Doubled braces in the format string produce literal braces, so the key ends in the GUID
		' wrapped in braces as registry CLSID keys require.
		Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Register(sKey)

	End Sub
	Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
		Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Unregister(sKey)

	End Sub

#End Region

    Private m_application As IApplication
    ''' <summary>
    ''' The resulting command name joins category and caption with an underscore, giving
    ''' GARNEMEX-GeoHMS_Build Walls.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Build Walls"
        m_message = m_caption
        m_toolTip = m_caption
        m_name = m_category & "_" & m_caption
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then
            Return
        End If

        'Get the IApplication interface
        m_application = CType(hook, IApplication)

        ' The command is enabled only when hosted by ArcMap; other hosts get a disabled command.
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim retVal As String

        Try
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", "", True) Then
                retVal = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(retVal, MsgBoxStyle.Information, m_caption)
                Return
            End If

            ' The license check reports through retVal, and any non-empty text is treated as a
            ' failure to show.
            RasterHelper.CheckSpatialAnalystLicense(retVal)

            If retVal <> "" Then
                MsgBox(retVal, MsgBoxStyle.Information, m_caption)
                Return
            End If

            'set up to use the ArcToolbox (arcToolbox) and the esriArcToolboxExtension
            Dim arcToolboxExt As IUID = New UIDClass()
            arcToolboxExt.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            Dim toolboxExtension As IArcToolboxExtension = CType(m_application.FindExtensionByCLSID(arcToolboxExt), IArcToolboxExtension)
            Dim arcToolbox As IArcToolbox = toolboxExtension.ArcToolbox

            'Get the BuildWalls tool and create a IGPToolCommandHelper2 for it.
            Dim GPTool As IGPTool = Nothing
            ' Lookup exceptions are swallowed so that a missing tool and a failing lookup both end
            ' in the same not-found message.
            Try
                GPTool = arcToolbox.GetToolbyNameString("BuildWalls_archydro")
            Catch e As Exception
            End Try
            If GPTool Is Nothing Then
                MsgBox("BuildWalls tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Return
            End If

            Dim cmdHelper As IGPToolCommandHelper2 = New GPToolCommandHelper()
            'Set the tool into the command.
            cmdHelper.SetTool(GPTool)

            'Create an array of connected FileNames.
            Dim varFileNames As New List(Of String)
            ' These values are passed positionally as the tool's parameter values, and the same
            ' list later names the layers copied into configuration, so both uses change together.
            varFileNames.Add("DEM")
            varFileNames.Add("WalledDEM")
            varFileNames.Add("ExtWallPoly")
            varFileNames.Add("IntWallFeature")
            varFileNames.Add("BreachLine")

            'Create an array and copy values into it from the list.

            Dim arrVariantsHappened As IArray = New ArrayClass()

            For Each k As String In varFileNames
                arrVariantsHappened.Add(k)
            Next

            'Validate and execute the GPTool using the command.
            GPTool.Validate(arrVariantsHappened, False, Nothing)

            Dim m_bResult As Boolean = True
            Dim cmdHelper2 As IGPToolCommandHelper2 = cmdHelper
            ' Shows the tool dialog modally over the application window with the pre-filled
            ' values; when m_bResult comes back False, the configuration update is skipped.
            cmdHelper2.InvokeModal(m_application.hWnd, arrVariantsHappened, m_bResult, CType(Nothing, IGPMessages))

            If Not m_bResult Then
                Return
            End If

            'add tool output to sw config.xml file
            ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
            Dim configNodeName As String = ApConfig.ConfigNodeName("BrinoDor.xml")
            ' An empty configured node name falls back to GeoHMSConfig so that the copy always has
            ' a target node.
            If configNodeName = "" Then configNodeName = "GeoHMSConfig"
            Dim pMap As IMap = ApConfigWork.pApProgMgr.pMap
            Dim nodeName As String = pMap.Name
            ' Copies the entries for the five names from the hydro node into the configuration
            ' under a node named after the current map.
            HMSConfig.CopyApLayerConfigNodes(varFileNames, nodeName, HMSConfig.C_HydroConfigNodeName, configNodeName, True)

        Catch ex As Exception
            ' Any exception is shown with its full text, including the stack trace.
            MsgBox(ex.ToString, Nothing, Nothing)
        End Try

    End Sub

End Class
