Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI

Imports System.Drawing
Imports System.Reflection
Imports stdole

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcCatalog

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display


''' <summary>
'''  a sample command to to MxCommand
''' </summary>
''' <remarks></remarks>
<ComClass(CmdFlowDirectionwithStreams.ClassId, CmdFlowDirectionwithStreams.InterfaceId, CmdFlowDirectionwithStreams.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdFlowDirectionwithStreams")> _
Public Class CmdFlowDirectionwithStreams
	Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM. It adds the command to ArcMap's command
    ''' category.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
  Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
        ''
        ' Add any COM registration code after the ArcGISCategoryRegistration() call
        ''
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
        ''
        ' Add any COM unregistration code after the ArcGISCategoryUnregistration() call
        ''
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces become literal braces, e.g.
        ' HKEY_CLASSES_ROOT\CLSID\{a94cdc6e-f0fd-4ef8-9c85-9c4cfec790bd}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Must match the registration key so the same entry is removed.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

	''' <summary>
	''' COM identity of the command used by ComClass and the registry key. A new value makes this a
	''' different class to ArcMap.
	''' </summary>
	Public Const ClassId As String = "a94cdc6e-f0fd-4ef8-9c85-9c4cfec790bd"
    Public Const InterfaceId As String = "f3adc4e2-9f95-4284-8753-520adca2bf7a"
    Public Const EventsId As String = "6e68b6e9-e0bb-4772-8fba-6ee276c4a23d"

    Private m_application As IApplication
    '
    ' constructor
    '
    Public Sub New()
        MyBase.New()

        Try

            ' Set category
            m_category = "Arc Hydro Tools"    '//localizable text
            ' Set Caption.
            m_caption = "Flow Direction with Streams" '//localizable text
            ' Set Message.
            m_message = Me.GetType().ToString() '//localizable text 
            ' Set tooltip
            m_toolTip = Me.GetType().ToString()   '//localizable text
            ' Set name.
            m_name = Me.GetType().Name

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The command is enabled only when the hook is ArcMap. With no hook, m_application stays
    ''' Nothing.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            Dim bEnabled As Boolean = m_enabled
        End If

    End Sub

    ''' <summary>
    ''' Same order as the sinks command: framework and config, saved document, licence, layers, the
    ''' two config parameters, computation, then two output rasters added to the map.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim sMsg As String

        'initialize apConfig vars
        Try

            Dim bFrameLoaded As Boolean = ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType().ToString) 'use GetType to avoid and SetType errors
            If bFrameLoaded Then
                If ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    'do nothing, work flow will call functions to initialize
                Else
                    ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                End If


                bFrameLoaded = True
            End If

            If Not bFrameLoaded Then Exit Sub

            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then Exit Sub

            'the pw command on the tool implies that user wants to see the inside and recalculate
            'so for call to findlayers (inside routine) don't open project 
            'because it is about to be opened to ignore flag Config.bMapDocProgPW

            Dim sConfigNodeName As String = ApConfig.ConfigNodeName("ArcHydroTools.xml")
            ' The debug level is read again from the config node on each click, so the log check
            ' below uses the current setting.
            ApConfigBasic.ProgDebugLevel = ApConfigWork.pApProgMgr.GetProgDebug(sConfigNodeName, "")

            ' Bit 2 of ProgDebugLevel enables this line. Levels 2, 3, 6 and 7 log it; 0, 1, 4 and
            ' 5 do not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)

            'first check for license level-------------------------------------------
            'License checking for ArcInfo is done in Validate Methods
            Dim strError As String
            ESRI.PRIREFEN.ApHydro.RasterHelper.CheckSpatialAnalystLicense(strError)

            ' An untouched strError is Nothing, which VB compares equal to "".
            If strError <> "" Then
                MsgBox(strError, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            '==========================================================================
            Dim cApLayers As ApLayers
            'Check ApLayers to see what ApLayers exists; ApPath and configname already added
            Dim iRes As Integer
            sMsg = ""

            'get what files exist and add missing ones to cApLayers collection
            iRes = FindLayersR(cApLayers, sMsg)

            ' None (0) continues, OK (1) ends quietly, and any other code shows sMsg and ends.
            If iRes <> Windows.Forms.DialogResult.None Then
                If iRes = Windows.Forms.DialogResult.OK Then
                    Exit Sub
                Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                    Exit Sub 'since it is used with ApProject, unlike others BRANCH master
                End If

            End If

            '=================================
            Dim dFirstStepSize As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "BurnStreamSlope", "StepSize", "", "")
            ' An empty StepSize setting falls back to 0.75, and so does a non-numeric one on the
            ' next line.
            dFirstStepSize = IIf(dFirstStepSize = "", 0.75, dFirstStepSize)
            dFirstStepSize = IIf(IsNumeric(dFirstStepSize), dFirstStepSize, 0.75)
            ' The text is parsed using the regional decimal separator before it is passed on.
            dFirstStepSize = ParseNumberWithRegionalSettingsDelimiter(dFirstStepSize)

            Dim dStartElev As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "AssignStreamSlope", "StartElevation", "", "")
            ' StartElevation falls back to 10000 when it is empty or non-numeric.
            dStartElev = IIf(dStartElev = "", 10000, dStartElev)
            dStartElev = IIf(IsNumeric(dStartElev), dStartElev, 10000)

            'Create progress dialog
            Dim pTrackCancel As ITrackCancel
            ' The tracker links the dialog's Cancel button to FlowDirectionWithStreams.
            pTrackCancel = New CancelTracker
            Dim pProgDlgFact As IProgressDialogFactory
            pProgDlgFact = New ProgressDialogFactory
            Dim pProDlg As IProgressDialog2
            pProDlg = pProgDlgFact.Create(pTrackCancel, 0)
            pProDlg.Description = "Generating flow direction with streams..."
            pProDlg.Title = m_caption
            pProDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProDlg.CancelEnabled = True

            Dim cAppLayers As ApLayers = cApLayers
            Try
                ESRI.PRIREFEN.ApHydro.ArcHydroOp.FlowDirectionWithStreams(cAppLayers, dFirstStepSize, dStartElev, pTrackCancel, Nothing, strError)
            Finally
                ' The dialog is hidden before any message box is shown.
                pProDlg.HideDialog()
            End Try
            pTrackCancel = Nothing

            If strError <> "" Then
                MsgBox(strError, , m_caption)
                Exit Sub
            End If

            Dim pGPUtils As IGPUtilities2
            pGPUtils = New GPUtilities

            ' Tag names must match FindLayersR. Each raster is opened from its layer's
            ' FullDataPathFC after the operation returns.
            Dim cAppLayer As PRIREFEN.ApFramework.ApLayer = cApLayers.GetApLayerByTagName("FdrStrAdj")
            Dim pFlowDirRD As IRasterDataset = pGPUtils.OpenRasterDatasetFromString(cAppLayer.FullDataPathFC)
            ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, pFlowDirRD, cAppLayer.Name, False, False)
            ApplySymbology(ApConfigWork.apProgMgr, cAppLayer, False)

            cAppLayer = cApLayers.GetApLayerByTagName("StreamLink")
            Dim pFlowDirLinkRD As IRasterDataset = pGPUtils.OpenRasterDatasetFromString(cAppLayer.FullDataPathFC)
            ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, pFlowDirLinkRD, cAppLayer.Name, False, False)
            ApplySymbology(ApConfigWork.apProgMgr, cAppLayer, False)

            MsgBox(m_caption & " successfully completed.", , m_caption)

        Catch ex As Exception
            ' Any exception during the click is shown to the user with the tool caption.
            MsgBox(ex.Message, , m_caption)
        End Try

    End Sub

    ''' <summary>
    ''' Declares the input and output layers by tag for FindApLayers and returns its
    ''' DialogResult-style code. On an exception it returns vbCancel, with sMsg starting
    ''' "FindLayers,-192 ".
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As PRIREFEN.ApFramework.ApLayers, ByRef sMsg As String) As Integer
        Dim iRes As Integer = 0
        Dim iUseCustForm As Integer = 0

        Try
            '
            Dim apProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr

            ' A collection passed in is kept and extended rather than replaced.
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            'Setup layers
            Dim cApLayer As PRIREFEN.ApFramework.ApLayer

            'Exists, doesn't exist, Type of layer: raster or vector, Added to Map
            'creation type, vector type, MustExist, ShortDescription, ToolTip

            'all other layers must start with __ for automatic identification
            cApLayer = cApLayers.Create("FlowDirGrid", True)
            ' FlowDirGrid and Stream are existing inputs given only a tag and the exists flag;
            ' everything else is left to the Create defaults.
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'define Stream
            cApLayer = cApLayers.Create("Stream", True)
            'add the fields it has
            Dim cApFields1 As PRIREFEN.ApFramework.ApFields = cApLayer.Fields
            Dim cApField1 As PRIREFEN.ApFramework.ApField
            ' HYDROID must already be present on Stream. The field is added before the layer joins
            ' the collection.
            cApField1 = cApFields1.Create("HYDROID", PRIREFEN.ApFramework.ApField.ApFieldMustExist.ApMustBeThere)
            cApFields1.Add(cApField1, cApField1.TagName)
            cApLayers.Add(cApLayer, cApLayer.TagName)


            'define FdrStrAdj grid; it is a new file
            cApLayer = cApLayers.Create("FdrStrAdj", False, ApLayer.ApLayerType.ApRasterLayer, ApLayer.ApLayerCreation.ApIsFromMulti)
            ' FdrStrAdj and StreamLink are new raster outputs, which OnClick opens by tag
            ' afterwards.
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'define StreamLink grid
            cApLayer = cApLayers.Create("StreamLink", False, ApLayer.ApLayerType.ApRasterLayer, ApLayer.ApLayerCreation.ApIsFromMulti)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'define DrainageLine
            cApLayer = cApLayers.Create("DrainageLine", False, _
             ApLayer.ApLayerType.ApVectorLayer, ApLayer.ApLayerCreation.ApIsVectorCOPY)
            'modified so it can be used as drainagelineprocessed and thus include FeatureID
            'add the fields it has
            Dim cApFields As PRIREFEN.ApFramework.ApFields = cApLayer.Fields
            Dim cApField As PRIREFEN.ApFramework.ApField
            ' DrainageLine is a new copy, so HYDROID and FEATUREID are both declared
            ' ApMustBeCreated.
            cApField = cApFields.Create("HYDROID", PRIREFEN.ApFramework.ApField.ApFieldMustExist.ApMustBeCreated, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            cApFields.Add(cApField, cApField.TagName)
            cApField = cApFields.Create("FEATUREID", PRIREFEN.ApFramework.ApField.ApFieldMustExist.ApMustBeCreated, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            cApFields.Add(cApField, cApField.TagName)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            Dim sCapTionR As String = m_caption
            Dim sConfig As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFilePath As String = ApConfig.getExePath & helpFileName
            sMsg = ""

            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim cForm1 As PRIREFEN.ApFramework.ApForm = Nothing

            ' iUseCustForm is 0 in this method, so no form is built and FindApLayers receives Nothing
            ' for cForm1.
            If iUseCustForm = 0 Then
                cForm1 = Nothing
            Else
                cForm1 = New PRIREFEN.ArcHydroTools.ApUserForm 'This opens the Form used for this tool

                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            iRes = PRIREFEN.ApHydro.ApConfig.FindApLayers(cApLayers, sConfig, sMsg, sCapTionR, sHelpFilePath, m_caption, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, cForm1, 1)

        Catch ex As Exception
            ' vbCancel equals DialogResult.Cancel (2), so OnClick shows sMsg and stops.
            iRes = vbCancel
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return iRes
    End Function
End Class
