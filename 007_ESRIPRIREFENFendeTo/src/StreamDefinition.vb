' Opens the stream definition geoprocessing tool from the ArcToolbox extension as a modal dialog,
' pre-filled with the StreamGrid and FlowAccGrid parameter values. Before that it checks that the
' document is saved and the Spatial Analyst license is available. After the tool succeeds, it
' reloads the configuration and copies the configuration nodes for those same two tags from the
' hydro configuration node into this application's node for the current map.
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework

Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Datasourcesfile
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.GeoprocessingUI

''' <summary>
''' COM-visible command with a fixed ProgId; the GUID constants below must stay as they are for COM
''' registration.
''' </summary>
<ComClass(StreamDefinition.ClassId, StreamDefinition.InterfaceId, StreamDefinition.EventsId), _
ProgId("ESRI.PRIREFEN.FendeTo.StreamDefinition")> _
Public NotInheritable Class StreamDefinition
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "c25c9f31-6be3-41ef-9ada-4617f466547b"
    Public Const InterfaceId As String = "b3f780e9-18f6-4fec-a8a4-d09318cd146a"
    Public Const EventsId As String = "6c45def3-d705-487a-807e-9ef5097e4f86"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces in String.Format produce literal braces, so a GUID g gives
        ' "HKEY_CLASSES_ROOT\CLSID\{g}", the key MxCommands registers under the ArcMap commands
        ' category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "Local Variables "
    Private m_application As ESRI.ArcGIS.Framework.IApplication
#End Region

#Region "Class Constructor"
    Public Sub New()
        MyBase.New()
        ' Category, caption and name are set in the constructor; m_name joins category and caption
        ' with "_".
        m_category = "GARNEMEX-GeoHMS"
        m_caption = "Stream Definition"
        m_message = m_caption
        m_toolTip = m_caption
        m_name = m_category & "_" & m_caption
    End Sub
#End Region

#Region "Overridden Class Methods"

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' The command is enabled only when the hook is an ArcMap application.
        If hook Is Nothing Then Exit Sub
        m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)
        'Disable if it is not ArcMap
        If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim exMsg As String

        Try

            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", "", True) Then
                exMsg = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(exMsg, MsgBoxStyle.Information, m_caption)
                Return
            End If
            RasterHelper.CheckSpatialAnalystLicense(exMsg)
            If exMsg <> "" Then
                MsgBox(exMsg, MsgBoxStyle.Information, m_caption)
                Return
            End If

            ' The ArcToolbox extension is located by its ProgID string and gives access to the
            ' toolbox.
            Dim uIDObj As ESRI.ArcGIS.esriSystem.IUID
            uIDObj = New ESRI.ArcGIS.esriSystem.UIDClass
            uIDObj.Value = "esriGeoprocessingUI.ArcToolboxExtension"
            Dim pArcToolboxExt As ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension
            pArcToolboxExt = CType(m_application.FindExtensionByCLSID(uIDObj), ESRI.ArcGIS.GeoprocessingUI.IArcToolboxExtension)
            Dim pArcToolbox As ESRI.ArcGIS.GeoprocessingUI.IArcToolbox
            pArcToolbox = pArcToolboxExt.ArcToolbox
            'dispatch the tool
            Dim apTool As ESRI.ArcGIS.Geoprocessing.IGPTool
            ' A failed tool lookup is treated the same as a missing tool.
            Try
                apTool = pArcToolbox.GetToolbyNameString("StreamDefinition_archydro")

            Catch ex As Exception
            End Try
            If apTool Is Nothing Then
                MsgBox("StreamDefinition tool not found. Please add Arc Hydro Tools to the toolbox and try again!")
                Exit Sub
            End If
            Dim pGpTool2 As ESRI.ArcGIS.Geoprocessing.IGPToolCommandHelper2
            pGpTool2 = New ESRI.ArcGIS.GeoprocessingUI.GPToolCommandHelperClass
            pGpTool2.SetTool(apTool)

            ' The same list is later passed to CopyApLayerConfigNodes, so the dialog's pre-filled
            ' values and the copied nodes always use the same tag names.
            Dim inputParamValues As List(Of String)
            inputParamValues = New List(Of String)
            inputParamValues.Add("StreamGrid")
            inputParamValues.Add("FlowAccGrid")
            ' Package up all input parameters
            Dim pInputParams As ESRI.ArcGIS.esriSystem.IArray
            pInputParams = New ArrayClass
            For Each tmpVal As String In inputParamValues
                pInputParams.Add(tmpVal)
            Next

            ' Validate Input Parameters
            apTool.Validate(pInputParams, False, Nothing)

            Dim blnResult As Boolean
            blnResult = True

            ' InvokeModal shows the tool dialog and sets blnResult; False ends the command without
            ' changing the configuration.
            pGpTool2.InvokeModal(m_application.hWnd, pInputParams, blnResult, Nothing)

            If blnResult Then
                Dim locConfigNodeName As String
                ' The configuration is reloaded before its node name is read; an empty name falls
                ' back to a fixed default.
                ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
                locConfigNodeName = ApConfig.ConfigNodeName("BrinoDor.xml")
                If locConfigNodeName = "" Then locConfigNodeName = "GeoHMSConfig"
                Dim map_ As IMap
                map_ = ApConfigWork.pApProgMgr.pMap
                If Not map_ Is Nothing Then
                    Dim mapName2 As String
                    mapName2 = map_.Name
                    ' The map name is translated to its configuration name before the nodes are
                    ' copied for that map.
                    mapName2 = ApConfigWork.pApProgMgr.GetXMLMapName(mapName2)
                    HMSConfig.CopyApLayerConfigNodes(inputParamValues, mapName2, HMSConfig.C_HydroConfigNodeName, locConfigNodeName, True)
                End If

            Else
                Return
            End If

        Catch ex As Exception

            ' Any exception is shown with its full text.
            MsgBox(ex.ToString)

        End Try
    End Sub

#End Region

End Class
