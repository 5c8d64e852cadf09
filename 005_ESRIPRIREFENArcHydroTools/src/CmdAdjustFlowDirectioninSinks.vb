' Adds an ArcMap command that adjusts flow direction in sinks from three input rasters and loads
' the resulting raster into the map. Shared registration methods put the command's CLSID key into
' the ArcMap command category when the assembly is COM-registered. OnCreate keeps the application
' hook and enables the command only inside ArcMap. OnClick runs a fixed chain of checks, asks
' FindLayersR to resolve the input and output layers, runs
' ApHydro.ArcHydroOp.AdjustFlowDirectioninSinks under a cancellable progress dialog, and then adds
' the output. The tag "DerangedFlowDir" links the layer set built in FindLayersR to the output
' lookup in OnClick.
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF.BaseClasses


Imports System.IO

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display

Imports ESRI.ArcGIS.Carto

Imports ESRI.PRIREFEN.ApFramework


''' <summary>
''' A command for adjusting flow directions in sinks
''' </summary>
<ComClass(CmdAdjustFlowDirectioninSinks.ClassId, CmdAdjustFlowDirectioninSinks.InterfaceId, CmdAdjustFlowDirectioninSinks.EventsId), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdAdjustFlowDirectioninSinks")> _
Public Class CmdAdjustFlowDirectioninSinks
    Inherits BaseCommand
#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are escaped literal braces, so the GUID ends up wrapped in one pair,
        ' e.g. "HKEY_CLASSES_ROOT\CLSID\{3bb4f8b0-335c-40a8-a3bc-e10cd096884e}" for this class.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds the same key as registration, so unregistering removes the entry that
        ' registration added.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub
#End Region
    Public Const ClassId As String = "3bb4f8b0-335c-40a8-a3bc-e10cd096884e" 'Class Id identifies a class
    Public Const InterfaceId As String = "53a4b4b3-f3c8-4d71-ac57-fc5e6ead0e35" 'Interface Id identifies the interface
    Public Const EventsId As String = "f80a4fee-bbe0-4052-9fcf-74298e62e78b" 'Event Id identifies the event interface

    ''' <summary>
    ''' Hook handed to OnCreate; it stays Nothing if OnCreate never received a hook, yet OnClick
    ''' passes it to the framework checks.
    ''' </summary>
    Private m_application As IApplication
    Public Sub New()
        MyBase.New()
        Try
            Me.m_category = "Arc Hydro Tools"
            Me.m_caption = "Adjust Flow Direction in Sinks"
            Me.m_message = Me.GetType().ToString()
            Me.m_toolTip = Me.GetType().ToString()
            Me.m_name = Me.GetType().Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The hook is cast to IApplication before its type is tested; with a Nothing hook m_enabled is
    ''' left as it was.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        'get the hook to the application
        If hook IsNot Nothing Then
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
    ''' Each early Return or Exit Sub ends the command without running the operation; an exception
    ''' from any step, including the operation itself, lands in the final Catch as a critical
    ''' message box.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try


            'read XML
            If False = ApHydro.ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType().ToString()) Then Return
            ' The XML configuration is initialised only when it is not already loaded, so later
            ' clicks skip initConfig.
            If Not ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApHydro.ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")

            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then Return


            ' Logs only when the bit with value 2 is set in the debug level, e.g. level 3 gives 3
            ' And 2 = 2 and logs, while level 1 gives 0 and does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApHydro.ApConfig.Write2Log(Me.GetType().ToString() & " first time chking XMLFILE is loaded=" & ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)


            'check license
            Dim sMsg As String
            ' sMsg comes back empty when the license check passes; any text is shown and ends the
            ' command.
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            Dim pLayers As ApFramework.ApLayers
            Dim sLayerMsg As String = ""
            Dim lret As Integer = FindLayersR(pLayers, sLayerMsg)

            ' A return of 1 ends silently; any other non-zero value, such as 2 from FindLayersR's
            ' own Catch, shows the collected message first.
            If lret <> 0 Then
                If lret = 1 Then Exit Sub
                ApConfigG.ShowMessage(sLayerMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                Exit Sub

            End If


            Dim pTrackCancel As ITrackCancel = New CancelTracker
            Dim pProDialogFact As IProgressDialogFactory = New ProgressDialogFactory
            ' The tracker given to the dialog is the same one passed to the operation below, which
            ' ties the dialog's cancel button to the running operation.
            Dim pProgressDlg As IProgressDialog2 = CType(pProDialogFact.Create(pTrackCancel, 0), IProgressDialog2)
            pProgressDlg.Description = "Adjusting flow direction in sinks..."
            pProgressDlg.Title = m_caption
            pProgressDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgressDlg.CancelEnabled = True

            Try
                ApHydro.ArcHydroOp.AdjustFlowDirectioninSinks(pLayers, 0, pTrackCancel, Nothing, sMsg)
            Finally
                ' Finally hides the dialog even when the operation throws, before the outer Catch
                ' reports the error.
                pProgressDlg.HideDialog()
            End Try
            pTrackCancel = Nothing
            ' A non-empty message from the operation stops the command before the output raster is
            ' opened or added to the map.
            If sMsg <> "" Then
                Dim tmp As MsgBoxResult = MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            'load output
            Dim pGPUtils As IGPUtilities2 = New GPUtilities
            Dim pAPLayer As ApFramework.ApLayer

            ' This tag must match the output layer registered in FindLayersR; its resolved
            ' FullDataPathFC is the path the raster is opened from.
            pAPLayer = pLayers.GetApLayerByTagName("DerangedFlowDir")
            Dim pRDS As IRasterDataset = pGPUtils.OpenRasterDatasetFromString(pAPLayer.FullDataPathFC)
            ApHydro.ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, pRDS, pAPLayer.Name, False, False)
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pAPLayer, False)

            'reporting 
            MsgBox(m_caption & " successfully completed.", vbOKOnly, m_caption)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, m_caption)

        End Try

    End Sub
    ''' <summary>
    ''' Builds a layer set of three input rasters and one output raster, keyed by tag name, and
    ''' returns whatever ApHydro.ApConfig.FindApLayers returns; any exception instead yields 2 with
    ''' a "FindLayers,-192" message.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApFramework.ApLayers, ByRef sMsg As String) As Integer

        Dim ilret As Integer = 0
        Dim ipret As Integer
        Dim pApLayer As ApFramework.ApLayer
        Dim iUseCustForm As Integer = 0


        Try

            Dim cApp As ApFramework.ApProgworkMgr = ApConfigWork.apProgMgr


            If cApLayers Is Nothing Then
                cApLayers = New ApFramework.ApLayers
            End If

            ' Regardless of what the caller passed, cApLayers ends up as a new empty set before
            ' the layers are added.
            cApLayers = New ApFramework.ApLayers

            'flow direction grid
            pApLayer = cApLayers.Create("FlowDirGrid", True, ApFramework.ApLayer.ApLayerType.eLayerRaster, ApFramework.ApLayer.ApLayerCreation.eCreateByDefault)
            ipret = cApLayers.Add(pApLayer, pApLayer.TagName)

            'sink point grid
            pApLayer = cApLayers.Create("SinkPointGrid", True, ApFramework.ApLayer.ApLayerType.eLayerRaster, ApFramework.ApLayer.ApLayerCreation.eCreateByDefault)
            ipret = cApLayers.Add(pApLayer, pApLayer.TagName)


            'sink polygrid
            pApLayer = cApLayers.Create("SinkPolyGrid", True, ApFramework.ApLayer.ApLayerType.eLayerRaster, ApFramework.ApLayer.ApLayerCreation.eCreateByDefault)
            ipret = cApLayers.Add(pApLayer, pApLayer.TagName)

            'output Derangeflow direction 
            pApLayer = cApLayers.Create("DerangedFlowDir", False, ApFramework.ApLayer.ApLayerType.eLayerRaster, ApFramework.ApLayer.ApLayerCreation.eCreateUnknown)
            ipret = cApLayers.Add(pApLayer, pApLayer.TagName)

            'send it to layermanager 

            Return ApHydro.ApConfig.FindApLayers(cApLayers, ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), sMsg, m_caption, ApHydro.ApConfig.getExePath & ApConfigAHT.helpFileName, m_caption, 1, iUseCustForm, 1, 5, 100, 60, 0.8, If(iUseCustForm = 0, 1, If(iUseCustForm = 1, 1, 0)), If(iUseCustForm = 0, Nothing, New ApUserForm), 1)

        Catch ex As Exception
            sMsg = "FindLayers,-192 " + ex.Message
            Return 2
        End Try

    End Function
End Class
