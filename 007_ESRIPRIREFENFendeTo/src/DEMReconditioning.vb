' Adds an ArcMap command that opens the Arc Hydro DEM Reconditioning geoprocessing tool in a modal
' dialog, prefilled with the layer tags RawDEM, AgreeStream and AgreeDEM. The COM register and
' unregister hooks put the class into the ArcMap commands category under its CLSID key. OnCreate
' keeps the application hook and enables the command only inside ArcMap, and OnClick relies on
' that stored hook. When the dialog reports success, the configuration entries for the three tags
' are copied from the hydro configuration node into the GeoHMS node for the current map.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoprocessingUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports System.Windows.Forms

''' <summary>
''' Defines the <c>DEMReconditioning</c> command.
''' </summary>
<ComClass(DEMReconditioning.ClassId, DEMReconditioning.InterfaceId, DEMReconditioning.EventsId)> _
<ProgId("ESRI.PRIREFEN.FendeTo.DEMReconditioning")> _
Public NotInheritable Class DEMReconditioning
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    Public Const ClassId As String = "c50f9f43-8172-45e2-9cbc-58c7e1755c59"
    Public Const InterfaceId As String = "b83a6558-c391-4adb-8d69-1da388125827"
    Public Const EventsId As String = "278c537b-8b8e-4493-8e02-6ef84595f16a"
    ''' <summary>
    ''' COM calls this when the assembly is registered, so the class appears among the ArcMap
    ''' commands that can be put on toolbars.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        '    Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

    End Sub
    <ComVisible(False), ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        '    Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces give literal braces, so the GUID c50f9f43-8172-45e2-9cbc-58c7e1755c59
        ' becomes HKEY_CLASSES_ROOT\CLSID\{c50f9f43-8172-45e2-9cbc-58c7e1755c59}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region


    ''' <summary>
    ''' Set in OnCreate and used by OnClick for the saved-document check, the extension lookup and
    ''' the dialog's parent window.
    ''' </summary>
    Private m_application As IApplication
    Public Sub New()
        MyBase.New()

        m_category = "GARNEMEX-GeoHMS"
        m_caption = "DEM Reconditioning"
        m_message = m_caption
        m_toolTip = m_caption
        ' Gives "GARNEMEX-GeoHMS_DEM Reconditioning".
        m_name = m_category & "_" & m_caption
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then
            Return
        End If
        m_application = CType(hook, IApplication)
        ' Any host other than ArcMap leaves the command disabled.
        If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
        Return
    End Sub

    Public Overrides Sub OnClick()
        Dim mes As String
        Try
            ' The command goes no further until the map document has been saved.
            If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", "", True) = False Then
                mes = "Please add data with appropriate projection to the map, save and try again!"
                MsgBox(mes, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If


            ' The license check reports through mes: when it is not empty afterwards it holds the
            ' text shown to the user and the command stops.
            RasterHelper.CheckSpatialAnalystLicense(mes)
            If mes <> "" Then
                MsgBox(mes, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            Dim pUIDAT As UID
            pUIDAT = New UID
            pUIDAT.Value = "esriGeoprocessingUI.ArcToolboxExtension"

            Dim pExtAT As IArcToolboxExtension
            Dim atbx As IArcToolbox
            ' The ArcToolbox extension is found by its ProgID, and its toolbox is where the Arc
            ' Hydro tool is looked up by name.
            pExtAT = m_application.FindExtensionByCLSID(pUIDAT)
            atbx = pExtAT.ArcToolbox

            Dim Gptooltool As IGPTool = Nothing
            ' A lookup that throws is ignored, so a throwing lookup and a tool that is not found
            ' both end in the same message below.
            Try
                Gptooltool = atbx.GetToolbyNameString("DEMReconditioning_archydro")
            Catch ex As Exception
            End Try
            If Gptooltool Is Nothing Then
                MsgBox("Please add Arc Hydro Tools to the toolbox and try again!")
                Exit Sub
            End If
            Dim gpToolHelper As IGPToolCommandHelper2
            gpToolHelper = New GPToolCommandHelperClass
            gpToolHelper.SetTool(Gptooltool)
            'set parameters for DEM Reconditioning
            Dim listParams As List(Of String) = New List(Of String)
            ' These strings are layer tag names; the same list later selects which configuration
            ' nodes are copied.
            listParams.Add("RawDEM")
            listParams.Add("AgreeStream")
            listParams.Add("AgreeDEM")
            Dim var As IArray = New ArrayClass
            For Each param As String In listParams
                var.Add(param)
            Next

            ' The values are checked against the tool's parameters before the dialog opens.
            Gptooltool.Validate(var, False, Nothing)
            Dim foundTool As Boolean = True
            ' The dialog is modal over the ArcMap window, and foundTool is filled in by the call,
            ' so the test below reads the dialog's outcome rather than the starting True.
            gpToolHelper.InvokeModal(m_application.hWnd, var, foundTool, Nothing)
            If foundTool = True Then
                ' The GeoHMS configuration is loaded before its node name is read; an empty name
                ' falls back to GeoHMSConfig.
                ApConfig.initConfig("BrinoDor.xml", False, "Ap", 0, "")
                Dim hmsNodeName As String = ApConfig.ConfigNodeName("BrinoDor.xml")
                If hmsNodeName = "" Then
                    hmsNodeName = "GeoHMSConfig"
                End If
                Dim pMap As IMap = ApConfigWork.pApProgMgr.pMap
                ' Copies the entries for RawDEM, AgreeStream and AgreeDEM from the hydro
                ' configuration node to the GeoHMS node, under the current map's name.
                HMSConfig.CopyApLayerConfigNodes(listParams, pMap.Name, HMSConfig.C_HydroConfigNodeName, hmsNodeName, True)
            End If
        Catch ex As Exception
            ' Any failure in the steps above is shown in full, stack trace included.
            MsgBox(ex.ToString)
        End Try

    End Sub


End Class
