' Adds an ArcMap command that prescreens a raw DEM for sinks. It runs the same framework,
' configuration, saved-document and Spatial Analyst checks before doing any work. FindLayersR uses
' FormSinkPrescreening to gather the input DEM, two generated raster outputs and a prescreen area,
' and returns the collection and the area by reference. OnClick passes both to
' ApHydro.ArcHydroOp.SinkPreScreen under a cancelable progress dialog. On success the PreFillDEM
' and Sink rasters are opened from their data paths, added to the map and symbolized; the tags
' RawDEM, PreFillDEM and Sink link the two methods.
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.IO
Imports System.Xml
Imports ESRI.PRIREFEN.ApFramework


Imports ESRI.ArcGIS.Geoprocessing


Imports ESRI.PRIREFEN.ApHydro

Imports ESRI.ArcGIS.Display

''' <summary>
''' Summary description for CmdSinkPrescreening.
''' </summary>
<ComClass(CmdSinkPrescreening.ClassId, CmdSinkPrescreening.InterfaceId, CmdSinkPrescreening.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdSinkPrescreening")> _
Public Class CmdSinkPrescreening
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "adba5b22-3406-4c54-a16d-d37d453f1be3"
    Public Const InterfaceId As String = "808114b3-db34-4e4a-812e-086bb51f8094"
    Public Const EventsId As String = "15242d45-3fc0-4ef2-9ccf-149f727c7eba"
#End Region

    ''' <summary>
    ''' Set from the hook in OnCreate and used by OnClick for the framework check and the
    ''' saved-document check.
    ''' </summary>
    Private m_application As IApplication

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
    ''' <summary>
    ''' The format gives HKEY_CLASSES_ROOT\CLSID\{g} for a GUID g, the key under which MxCommands
    ''' registers the command.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' Sets the ArcMap category and caption, and uses the full type name as message and tooltip;
    ''' any exception is only traced.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_category = "Arc Hydro Tools" 'localizable text 
            m_caption = "Sink Prescreening"  'localizable text 
            m_message = Me.GetType.ToString
            m_toolTip = Me.GetType.ToString 'localizable text 
            m_name = Me.GetType.Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Enabled only in ArcMap (IMxApplication); the hook is stored before that test so that OnClick
    ''' can use it later.
    ''' </summary>
    Public Overloads Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            If (m_enabled = True) Then
            End If
        End If

    End Sub

    ''' <summary>
    ''' The guards run in a fixed order, and each one can end the click; an exception anywhere below
    ''' ends in the outer Catch and is shown with the caption.
    ''' </summary>
    Public Overloads Overrides Sub OnClick()
        Try
            If Not ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then Exit Sub
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            End If
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then Exit Sub
            ' Logging happens only when bit 2 of ProgDebugLevel is set.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then Call ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)

            'check if there is spatial analyst Licence
            Dim sErr As String
            RasterHelper.CheckSpatialAnalystLicense(sErr)
            If sErr <> "" Then
                MsgBox(sErr, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            '


            '
            '1. now check if we can find everything
            ' find DEM,
            Dim pLayers As ApLayers
            Dim sMsg As String = "", dPresceenArea As Double
            ' dPresceenArea is filled by FindLayersR from the form's text box; when the call
            ' returns non-zero the command exits before the value is used.
            Dim iRes As Integer = FindLayersR(pLayers, dPresceenArea, sMsg)
            If iRes <> 0 Then
                ' FindLayersR sets 1 when the form reports cancellation, so that path ends without
                ' a message.
                If iRes = 1 Then
                    Exit Sub
                Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                    Exit Sub
                End If
            End If
            '

            Dim pTrackCancel As ITrackCancel = New CancelTrackerClass
            Dim pProgDlgFact As IProgressDialogFactory = New ProgressDialogFactoryClass
            ' The cancel tracker is shared between the dialog and SinkPreScreen, which connects
            ' the cancel button to the operation.
            Dim pProgDlg As IProgressDialog2 = pProgDlgFact.Create(pTrackCancel, 0)
            pProgDlg.Description = "Prescreening sinks..."
            pProgDlg.Title = m_caption
            pProgDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgDlg.CancelEnabled = True

            Dim pGPMessages As IGPMessages = Nothing
            Dim outDirGrid As String
            Try
                ' Errors come back through sErr, while the returned string is kept for the final
                ' message box.
                outDirGrid = ApHydro.ArcHydroOp.SinkPreScreen(pLayers, dPresceenArea, 0, pTrackCancel, pGPMessages, sErr)
            Finally
                ' The dialog is hidden in Finally so that it closes even when SinkPreScreen
                ' throws.
                pProgDlg.HideDialog()
            End Try
            pTrackCancel = Nothing
            '
            If (sErr <> "") Then
                MsgBox(sErr, , m_caption)
                Exit Sub
            End If
            '
            'that is it
            '
            Dim pGPUtil As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities

            Dim pApLayer As ApLayer = pLayers.GetApLayerByTagName("PreFillDEM")
            ' The PreFillDEM raster is opened from the data path resolved in FindLayersR, added to
            ' the map under its resolved name and then symbolized.
            Dim inDirGrid As ESRI.ArcGIS.Geodatabase.IRasterDataset = pGPUtil.OpenRasterDatasetFromString(pApLayer.FullDataPathFC)
            ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, inDirGrid, pApLayer.Name, False, False)
            '
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pApLayer, False)
            Dim pAPLayer2 As ApLayer = pLayers.GetApLayerByTagName("Sink")
            Dim outSinkGrid As ESRI.ArcGIS.Geodatabase.IRasterDataset = pGPUtil.OpenRasterDatasetFromString(pAPLayer2.FullDataPathFC)
            ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, outSinkGrid, pAPLayer2.Name, False, False)
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pAPLayer2, False)
            ' A non-empty string returned by SinkPreScreen is shown as it stands, in place of the
            ' standard completion text.
            If (outDirGrid <> "") Then
                MsgBox(outDirGrid, , m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", , m_caption)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, , m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the request for the RawDEM input and the generated PreFillDEM and Sink rasters, with
    ''' no field lists, and runs FindApLayers with the custom prescreening form. The prescreen area
    ''' and the collection are returned by reference. The result is 1 on cancel, 2 with a message on
    ''' any exception, and otherwise whatever FindApLayers returns.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef prescreenArea As Double, ByRef sMsg As String) As Integer
        '
        'make sure we have all layers
        Dim iResult As Integer = 0
        Dim pApLayer As ApLayer
        ' The value is 1, so the custom form is always created and iUseDescName stays 1.
        Dim iUseCustForm As Integer = 1
        Dim pForm As FormSinkPrescreening
        Try
            Dim pApLayers As ApProgworkMgr = ApConfigWork.apProgMgr
            If cApLayers Is Nothing Then cApLayers = New ApLayers
            pApLayer = cApLayers.Create("RawDEM", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)
            '1. 2. PreFillDEM and Sink
            pApLayer = cApLayers.Create("PreFillDEM", False)
            ' Unlike the feature outputs in the evaluation command, the generated flag is set
            ' through CanCreate after Create, and only then is the layer added to the collection.
            pApLayer.CanCreate = ApLayer.ApLayerCreation.eLCTGenerated
            cApLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = cApLayers.Create("Sink", False)
            pApLayer.CanCreate = ApLayer.ApLayerCreation.eLCTGenerated
            cApLayers.Add(pApLayer, pApLayer.TagName)

            Dim caption As String = m_caption
            Dim ConfgNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim HelpPathName As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sUsage As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim pCustomForm As ApForm = Nothing
            If iUseCustForm = 0 Then
                pCustomForm = Nothing
            Else
                ' The form reaches FindApLayers through pCustomForm, and its state is read back
                ' from that same object after the call.
                pCustomForm = New FormSinkPrescreening()
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            iResult = ApConfig.FindApLayers(cApLayers, ConfgNodeName, sMsg, caption, HelpPathName, sUsage, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pCustomForm, 1)
            ' A cancel on the form overrides whatever FindApLayers returned and replaces it with
            ' 1.
            If pCustomForm.bCancelled = True Then
                iResult = 1
            Else
                pForm = pCustomForm
                ' CDbl converts the text using the current culture, so "2.5" gives 2.5 where the
                ' decimal separator is a point; empty or non-numeric text throws, which the Catch
                ' turns into result 2.
                prescreenArea = CDbl(pForm.txtPrescreenArea.Text)
            End If

        Catch ex As Exception
            iResult = 2
            sMsg = "FindLayers,-192 " & ex.Message
        Finally
            ' Runs on every path; by this point the area has already been copied into
            ' prescreenArea.
            pForm = Nothing
        End Try
        Return iResult
    End Function
End Class
