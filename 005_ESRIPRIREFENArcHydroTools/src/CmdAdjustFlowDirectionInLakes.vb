' Implements an ArcMap command that runs the hydro library's lake flow-direction adjustment and
' adds the resulting raster to the map. OnCreate enables it only in ArcMap. OnClick loads the
' framework configuration and checks the Spatial Analyst license, then resolves four tagged layers
' through FindLayersR. It runs AdjustFlowDirectioninLakes under a cancelable progress dialog, then
' opens the BowlFlowDir output by its full path, adds it to the map and applies symbology.
' FindLayersR returns 0 on success. OnClick ends quietly on 1 and shows the returned message for
' any other value.
Option Explicit On
Option Strict Off
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.esriSystem

''' <summary>
''' The class, interface and events identities come from the GUID constants, so changing one gives
''' the command a new COM identity.
''' </summary>
<ComClass(CmdAdjustFlowDirectionInLakes.ClassId, CmdAdjustFlowDirectionInLakes.InterfaceId, CmdAdjustFlowDirectionInLakes.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdAdjustFlowDirectionInLakes")> _
Public Class CmdAdjustFlowDirectionInLakes
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "4bf4bc04-f22a-4aef-a0e5-618e3cac054d"
    Public Const InterfaceId As String = "83970d60-cc06-4957-b911-212e92aa0883"
    Public Const EventsId As String = "66dd3bd7-d903-4493-83ce-f801694e5835"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration and puts the class in the ArcMap commands category so ArcMap
    ''' can list it.
    ''' </summary>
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
        ' Doubled braces produce literal braces around the GUID in the CLSID key path.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Private m_application As IApplication
    ''' <summary>
    ''' Unlike the caption, the message and tooltip show the full type name.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Adjust Flow Direction in Lakes"
            m_message = Me.GetType.ToString
            m_toolTip = Me.GetType.ToString
            m_name = Me.GetType.Name

        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Stores the application for OnClick and enables the command only when the hook is an ArcMap
    ''' application.
    ''' </summary>
    Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook

            'Disable if it is not in ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    Public Overrides Sub OnClick()
        ' Declared outside the Try so the Catch can hide the dialog if the adjustment throws.
        Dim pProgressDlg As ESRI.ArcGIS.Framework.IProgressDialog2 = Nothing
        Try
            Dim sMessage As String
            Dim dirRaster As IRasterDataset
            Dim pLayer As ApLayer

            'goto in the event of error only, otherwise silently bail
            If ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then
                If Not XMLLoaded("ArcHydroTools.xml") Then
                    initConfig("ArcHydroTools.xml", True, "Ap", ProgDebugLevel, "")
                End If

                If Not apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then
                    Exit Sub
                End If

            Else
                Exit Sub
            End If
            If (ProgDebugLevel And ApProgDebugEnum.apProgDebugEnumDebug) = ApProgDebugEnum.apProgDebugEnumDebug Then Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)

            '  check license
            Call RasterHelper.CheckSpatialAnalystLicense(sMessage)
            If sMessage <> "" Then
                MsgBox(sMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            Dim iStatus As Integer
            Dim pApLayers As ApLayers

            Dim sMsg As String

            sMsg = ""
            ' cApLayers is ByRef, so pApLayers receives the collection that FindLayersR builds.
            iStatus = FindLayersR(pApLayers, sMsg)
            If iStatus <> 0 Then
                ' Status 1 ends quietly, while any other non-zero status shows the text that
                ' FindLayersR put in sMsg.
                If iStatus = 1 Then
                    Exit Sub
                Else
                    ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                    GoTo Quit
                End If
            Else


                Dim pCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
                pCancel = New ESRI.ArcGIS.Display.CancelTrackerClass

                Dim pProgressDlgFact As IProgressDialogFactory
                pProgressDlgFact = New ProgressDialogFactory
                ' Binding the cancel tracker to the dialog lets the Cancel button signal the
                ' adjustment through pCancel.
                pProgressDlg = pProgressDlgFact.Create(pCancel, 0)
                pProgressDlg.Description = "Adjusting flow direction in lakes..."
                pProgressDlg.Title = m_caption
                pProgressDlg.Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpinner
                pProgressDlg.CancelEnabled = True
                ' Errors come back as text in sMessage rather than as exceptions, which is why it
                ' is tested after the call.
                AdjustFlowDirectioninLakes(pApLayers, 0, pCancel, Nothing, sMessage)
                ' The dialog is hidden before any message box so it does not stay on screen behind
                ' it.
                pProgressDlg.HideDialog()
                pCancel = Nothing

                If sMessage <> "" Then
                    MsgBox(sMessage, MsgBoxStyle.OkOnly, m_caption)
                    GoTo Quit
                End If

                ' BowlFlowDir is the output layer, and its path now points at the raster the
                ' adjustment wrote.
                pLayer = pApLayers.GetApLayerByTagName("BowlFlowDir")

                Dim pGPUtilities As IGPUtilities2
                pGPUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                ' The raster is opened from its full data path rather than from a map layer,
                ' because the output may not be in the map yet.
                dirRaster = pGPUtilities.OpenRasterDatasetFromString(pLayer.FullDataPathFC)

                Call AddRasterDatasetToMap(pApp, dirRaster, pLayer.Name, False, False)
                Call ApplySymbology(apProgMgr, pLayer, False)

                MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)

            End If

        Catch ex As Exception
            ' Any exception hides the progress dialog and ends the command with a message to the user.
            If Not pProgressDlg Is Nothing Then pProgressDlg.HideDialog()
            MsgBox(ex.Message, MsgBoxStyle.Critical, m_caption)
            GoTo Quit
        End Try

Quit:

    End Sub

    ''' <summary>
    ''' Builds the four layer specifications and lets the framework match them to the map and
    ''' configuration. The result is 0 on success, another code from FindApLayers, or 2 with a
    ''' message if anything throws.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim T1 As Double
        Dim pApLayerTmp As ApLayer
        Dim iUseCustForm As Integer = 0
        Try
            T1 = Date.Now().Ticks
            Dim pApHydroConfig As ApProgworkMgr = apProgMgr
            FindLayersR = 0

            If cApLayers Is Nothing Then cApLayers = New ApLayers

            ' A fresh collection always replaces whatever the caller passed in, so each call
            ' starts from these four specifications.
            cApLayers = New ApLayers
            ' FlowDirGrid, Lake and StreamGrid use apLayerCreationExist because they are inputs;
            ' only BowlFlowDir is allowed to be created.
            pApLayerTmp = cApLayers.Create("FlowDirGrid", True, ApLayer.ApLayerType.apLayerGrid, ApLayer.ApLayerCreation.apLayerCreationExist)
            Call cApLayers.Add(pApLayerTmp, pApLayerTmp.TagName)

            pApLayerTmp = cApLayers.Create("BowlFlowDir", False, ApLayer.ApLayerType.apLayerGrid, ApLayer.ApLayerCreation.apLayerCanCreateFromGX)
            Call cApLayers.Add(pApLayerTmp, pApLayerTmp.TagName)

            pApLayerTmp = cApLayers.Create("Lake", True, ApLayer.ApLayerType.apLayerFeature, ApLayer.ApLayerCreation.apLayerCreationExist, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False)
            Call cApLayers.Add(pApLayerTmp, pApLayerTmp.TagName)

            pApLayerTmp = cApLayers.Create("StreamGrid", True, ApLayer.ApLayerType.apLayerGrid, ApLayer.ApLayerCreation.apLayerCreationExist)
            Call cApLayers.Add(pApLayerTmp, pApLayerTmp.TagName)

            Dim pForm As ApForm = Nothing
            Dim iUseDescName As Integer = 1
            ' With iUseCustForm at 0, no custom form is built and descriptive names stay on.
            If iUseCustForm = 0 Then
                pForm = Nothing
            Else
                pForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If
            FindLayersR = ApConfig.FindApLayers(cApLayers, GetConfigNodeName("ArcHydroTools.xml"), sMsg, m_caption, ApConfig.getExePath & ApConfigAHT.helpFileName, m_caption, 1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, pForm, 1)

        Catch ex As Exception
            ' Any exception becomes status 2, so OnClick shows this message instead of ending
            ' quietly.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
    End Function

End Class
