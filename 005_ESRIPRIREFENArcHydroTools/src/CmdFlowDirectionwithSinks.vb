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
<ComClass(CmdFlowDirectionwithSinks.ClassId, CmdFlowDirectionwithSinks.InterfaceId, CmdFlowDirectionwithSinks.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdFlowDirectionwithSinks")> _
Public Class CmdFlowDirectionwithSinks
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM. It adds the command to ArcMap's command
    ''' category so it can be placed on a toolbar.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
        ''
        ' Add any COM registration code after the ArcGISCategoryRegistration() call
        ''
    End Sub

    ''' <summary>
    ''' Counterpart of RegisterFunction. It removes the category entry when the assembly is
    ''' unregistered.
    ''' </summary>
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
        ' The doubled braces become literal braces around the GUID, giving a key such as
        ' HKEY_CLASSES_ROOT\CLSID\{510242a5-2e7f-486e-9289-8857e06bc4b5}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Must build the same key as ArcGISCategoryRegistration so the same entry is removed.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' These GUIDs are the command's COM identity, used by ComClass and by the registry key above.
    ''' A new value makes this a different class to ArcMap.
    ''' </summary>
    Public Const ClassId As String = "510242a5-2e7f-486e-9289-8857e06bc4b5"
    Public Const InterfaceId As String = "0fb249ab-aded-444f-8167-5c4915a96d71"
    Public Const EventsId As String = "d6a440e5-c729-416f-8ff8-22e039f47049"

    Private m_application As IApplication
    '
    ' constructor
    '
    Public Sub New()
        MyBase.New()

        ' Any exception here is only written to trace output and not rethrown, so the command
        ' object is still created.
        Try

            ' Set category
            m_category = "Arc Hydro Tools"    '//localizable text
            ' Set Caption.
            m_caption = "Flow Direction with Sinks" '//localizable text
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
    ''' ArcGIS passes the hosting application as hook, and the command is enabled only when it is
    ''' ArcMap. With no hook, m_application stays Nothing and m_enabled keeps the base class value.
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
    ''' The steps run in order and each failed check ends the click: framework and config loaded,
    ''' document saved, Spatial Analyst licence, layer lookup, computation, then the three output
    ''' rasters added to the map.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim sMsg As String

        'initialize apConfig vars
        Try

            ' Later calls rely on ApConfig and ApConfigWork state, so the framework must be loaded
            ' first. The config file is initialised only when it is not already loaded, so an
            ' earlier load is kept.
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

            ' The tool stops unless IsDocumentSaved returns True.
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then Exit Sub

            'the pw command on the tool implies that user wants to see the inside and recalculate
            'so for call to findlayers (inside routine) don't open project 
            'because it is about to be opened to ignore flag Config.bMapDocProgPW

            'this next call should only occur for to check pw for inside project actions subsequent to the initial startup
            '(each time you do an open)
            'First time just added bFrameLoaded function
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)

            'first check for license level-------------------------------------------
            'License checking for ArcInfo is done in Validate Methods
            Dim strError As String
            ' The licence check reports through strError, and any non-empty text stops the
            ' command.
            ESRI.PRIREFEN.ApHydro.RasterHelper.CheckSpatialAnalystLicense(strError)

            ' strError starts as Nothing, which VB compares equal to "", so an untouched value
            ' counts as no error.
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

            ' iRes is a DialogResult value. None (0) goes on to the computation and OK (1) ends
            ' quietly. Anything else, including vbCancel (2) from an exception in FindLayersR,
            ' shows sMsg and ends.
            If iRes <> Windows.Forms.DialogResult.None Then
                If iRes = Windows.Forms.DialogResult.OK Then
                    Exit Sub
                Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                    Exit Sub 'since it is used with ApProject, unlike others BRANCH master
                End If

            End If

            'Create progress dialog
            Dim pTrackCancel As ITrackCancel
            ' The same tracker is given to the progress dialog and to FlowDirectionWithSinks, so
            ' the dialog's Cancel button is tied to the running operation.
            pTrackCancel = New CancelTracker
            Dim pProgDlgFact As IProgressDialogFactory
            pProgDlgFact = New ProgressDialogFactory
            Dim pProDlg As IProgressDialog2
            ' 0 is passed as the parent window handle.
            pProDlg = pProgDlgFact.Create(pTrackCancel, 0)
            pProDlg.Description = "Computing flow direction with sinks..."
            pProDlg.Title = m_caption
            pProDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProDlg.CancelEnabled = True

            Dim cAppLayers As ApLayers = cApLayers
            Try
                ESRI.PRIREFEN.ApHydro.ArcHydroOp.FlowDirectionWithSinks(cAppLayers, 0, pTrackCancel, Nothing, strError)
            Finally
                ' The dialog is hidden before any message box, so it does not stay over the error or
                ' success message.
                pProDlg.HideDialog()
            End Try
            pTrackCancel = Nothing

            If strError <> "" Then
                MsgBox(strError, , m_caption)
                Exit Sub
            End If

            Dim pGPUtils As IGPUtilities2
            pGPUtils = New GPUtilities


            ' Tag names here must match those registered in FindLayersR. Each raster is opened
            ' from its layer's FullDataPathFC, so the operation must have produced it at that
            ' path.
            Dim cAppLayer As PRIREFEN.ApFramework.ApLayer = cApLayers.GetApLayerByTagName("FlowDirGrid")
            Dim pFlowDirRD As IRasterDataset = pGPUtils.OpenRasterDatasetFromString(cAppLayer.FullDataPathFC)
            ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, pFlowDirRD, cAppLayer.Name, False, False)
            ApplySymbology(ApConfigWork.apProgMgr, cAppLayer, False)

            cAppLayer = cApLayers.GetApLayerByTagName("SinkLink")
            Dim pFlowDirLinkRD As IRasterDataset = pGPUtils.OpenRasterDatasetFromString(cAppLayer.FullDataPathFC)
            ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, pFlowDirLinkRD, cAppLayer.Name, False, False)
            ApplySymbology(ApConfigWork.apProgMgr, cAppLayer, False)

            cAppLayer = cApLayers.GetApLayerByTagName("SinkWatershedGrid")
            Dim pFlowDirGridRD As IRasterDataset = pGPUtils.OpenRasterDatasetFromString(cAppLayer.FullDataPathFC)
            ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, pFlowDirGridRD, cAppLayer.Name, False, False)
            ApplySymbology(ApConfigWork.apProgMgr, cAppLayer, False)

            MsgBox(m_caption & " successfully completed.", , m_caption)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try

    End Sub


    ''' <summary>
    ''' Declares the tool's input and output layers by tag and hands them to FindApLayers, which
    ''' finds the existing ones and adds the missing ones. The result is a DialogResult-style code
    ''' that OnClick tests. On an exception it returns vbCancel, with sMsg starting "FindLayers,-192
    ''' ".
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As PRIREFEN.ApFramework.ApLayers, ByRef sMsg As String) As Integer
        Dim iRes As Integer = 0
        Dim iUseCustForm As Integer = 0

        Try
            '
            Dim apProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr

            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            '
            Dim cApLayers1 As PRIREFEN.ApFramework.ApLayers = Nothing
            cApLayers = New ApLayers
            'Setup layers
            Dim cApLayer As PRIREFEN.ApFramework.ApLayer

            'Exists, doesn't exist, Type of layer: raster or vector, Added to Map
            'creation type, vector type, MustExist, ShortDescription, ToolTip

            'all other layers must start with __ for automatic identification
            cApLayer = cApLayers.Create("HydroDEM", True, _
             ApLayer.ApLayerType.ApRasterLayer, ApLayer.ApLayerCreation.ApIsVectorFC)
            ' The second argument of Create says whether the layer already exists. HydroDEM,
            ' ExtWallPoly and DerangedPoly are inputs (True); the rest are new outputs (False).
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'New files, just specify that they don't exist and are in __ALLFILES
            cApLayer = cApLayers.Create("FlowDirGrid", False, _
              ApLayer.ApLayerType.ApRasterLayer, ApLayer.ApLayerCreation.ApIsFromMulti)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            cApLayer = cApLayers.Create("ExtWallPoly", True, _
             ApLayer.ApLayerType.ApVectorLayer, ApLayer.ApLayerCreation.ApIsVectorFC, , ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, _
             ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, True) 'feature type default is esriFTSimple;addtomap=True
            ' ExtWallPoly is the only layer here passed True for add-to-map.
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'define DerangedPoly
            cApLayer = cApLayers.Create("DerangedPoly", True, _
             ApLayer.ApLayerType.ApVectorLayer, ApLayer.ApLayerCreation.ApIsVectorFC, , ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, _
             ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False) 'feature type default is esriFTSimple
            cApLayers.Add(cApLayer, cApLayer.TagName)
            'add the fields it has
            Dim cApFields1 As PRIREFEN.ApFramework.ApFields = cApLayer.Fields
            Dim cApField1 As PRIREFEN.ApFramework.ApField
            ' In DerangedPoly, HYDROID is ApMustBeThere while ISSINK is only ApYes.
            cApField1 = cApFields1.Create("ISSINK", PRIREFEN.ApFramework.ApField.ApFieldMustExist.ApYes, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger)
            cApFields1.Add(cApField1, cApField1.TagName)

            cApField1 = cApFields1.Create("HYDROID", PRIREFEN.ApFramework.ApField.ApFieldMustExist.ApMustBeThere, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            cApFields1.Add(cApField1, cApField1.TagName)

            'define SinkPoint
            cApLayer = cApLayers.Create("SinkPoint", False, _
             ApLayer.ApLayerType.ApVectorLayer, ApLayer.ApLayerCreation.ApIsVectorCOPY, , ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
             ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False) 'feature type default is esriFTSimple
            cApLayers.Add(cApLayer, cApLayer.TagName)
            'add the fields it has
            cApFields1 = cApLayer.Fields
            ' SinkPoint is a new copy, so its HYDROID field is declared ApMustBeCreated.
            cApField1 = cApFields1.Create("HYDROID", PRIREFEN.ApFramework.ApField.ApFieldMustExist.ApMustBeCreated, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            cApFields1.Add(cApField1, cApField1.TagName)

            'define SinkLink grid
            cApLayer = cApLayers.Create("SinkLink", False, _
             ApLayer.ApLayerType.ApRasterLayer, ApLayer.ApLayerCreation.ApIsFromMulti, cApFields1)
            ' At this point cApFields1 holds the SinkPoint fields, so SinkLink is created with
            ' that HYDROID definition. Moving the SinkPoint block would change what SinkLink
            ' receives.
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'define SinkWatershed grid
            cApLayer = cApLayers.Create("SinkWatershedGrid", False, _
             ApLayer.ApLayerType.ApRasterLayer, ApLayer.ApLayerCreation.ApIsFromMulti)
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
            ' vbCancel equals DialogResult.Cancel (2), so OnClick shows sMsg instead of
            ' continuing.
            iRes = vbCancel
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return iRes
    End Function

End Class
