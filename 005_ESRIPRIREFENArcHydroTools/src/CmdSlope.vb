' Adds an ArcMap command that builds a slope grid from a DEM. OnClick first checks that the
' framework is loaded, that the configuration is present, that the document is saved and that a
' Spatial Analyst license is available. FindLayersR then builds the "RawDEM" input and "WshSlope"
' output layer entries, shows FormSlope through ApConfig.FindApLayers and returns the chosen slope
' measurement. It reports success, cancel or error through codes 0, 1 and any other value.
' ArcHydroOp.GenerateSlope runs under a cancellable progress dialog, and on success the output
' raster is opened from the WshSlope entry's path, added to the map and symbolised.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ApConfig = ESRI.PRIREFEN.ArcHydroTools.ApConfigAHT

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework

#End Region


''' <summary>
''' ComClass exposes the command to COM under these identifiers, and ProgId gives the name it is
''' created by.
''' </summary>
<ComClass(CmdSlope.ClassId, CmdSlope.InterfaceId, CmdSlope.EventsId), _
    ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdSlope")> _
Public Class CmdSlope : Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' Changing any of these constants makes COM see a different class and interfaces, so the
    ''' command would need registering again.
    ''' </summary>
    Public Const ClassId As String = "15d145b4-fcf7-4ba8-bace-aa03ae2124e2"
    Public Const InterfaceId As String = "089641ed-96d5-4b71-be46-f39810194cea"
    Public Const EventsId As String = "25b01084-508c-4821-b4a7-f3ff56e49a77"
#End Region

    ''' <summary>
    ''' Set from the hook in OnCreate and used by OnClick for the framework check, the
    ''' saved-document check and the init call.
    ''' </summary>
    Private m_application As ESRI.ArcGIS.Framework.IApplication

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    ''' <summary>
    ''' Mirrors RegisterFunction, removing the command from the ArcMap command category on
    ''' unregistration.
    ''' </summary>
    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces emit literal braces, so a type GUID g gives the key
        ' "HKEY_CLASSES_ROOT\CLSID\{g}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' These BaseCommand fields supply the category, caption, status-bar message and tooltip;
    ''' m_name becomes "CmdSlope".
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Slope"
            m_message = "Determine Slope grid for a DEM"
            m_toolTip = "Determine Slope grid for a DEM"
            m_name = Me.GetType().Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook
            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            If m_enabled Then
                ' Loads the shared configuration only once, so a later OnClick normally finds it
                ' already loaded.
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim msg As String
        Dim outputMeasurement As String
        Dim cApLayers As ApLayers
        Try
            ' The whole command body runs only when ApFrameworkLoaded returns True; otherwise
            ' OnClick ends without a message of its own.
            If ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType().ToString()) Then
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ' Here the configuration is loaded with initConfig, the "Ap" prefix and the
                    ' current debug level, unlike the init call in OnCreate.
                    ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                End If
                ' Stops when IsDocumentSaved returns False.
                If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then Exit Sub

                ' Bit-mask test: the log line is written only when the dlShowDiagnostics flag is
                ' set in ProgDebugLevel.
                If CInt(ApConfigBasic.ProgDebugLevel And ApConfig.DebugLevels.dlShowDiagnostics) = ApConfig.DebugLevels.dlShowDiagnostics Then
                    ApConfig.Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
                End If

                ' The license check reports only through msg; any non-empty text stops the command
                ' before a form is shown.
                RasterHelper.CheckSpatialAnalystLicense(msg)
                If msg <> "" Then
                    MsgBox(msg, MsgBoxStyle.Information, m_caption)
                    Exit Sub
                End If

                Dim sMsg As String = ""
                Dim rval As Integer
                ' Return codes: 1 means the user cancelled, so the command exits silently; 0
                ' continues; any other value, such as 2 from an exception, shows sMsg.
                rval = FindLayersR(cApLayers, outputMeasurement, sMsg)
                If rval = 1 Then
                    Exit Sub
                ElseIf rval <> 0 Then
                    ApConfigG.ShowMessage(sMsg, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1L)
                    Exit Sub
                End If

                ' The tracker is shared by the progress dialog and GenerateSlope, so Cancel on the
                ' dialog can reach the running operation.
                Dim trackCancel As ITrackCancel = New CancelTrackerClass
                Dim pStepPro As IProgressDialog2
                Dim pProDlgFact As IProgressDialogFactory = New ProgressDialogFactory
                pStepPro = pProDlgFact.Create(trackCancel, 0)

                pStepPro.Description = "Generating slope grid..."
                pStepPro.Title = m_caption
                pStepPro.Animation = esriProgressAnimationTypes.esriProgressSpiral
                pStepPro.CancelEnabled = True

                ' The Finally hides the dialog even if GenerateSlope throws; the outer Catch then
                ' shows the exception text.
                Try
                    Call ArcHydroOp.GenerateSlope(cApLayers, outputMeasurement, trackCancel, Nothing, msg)
                Finally
                    pStepPro.HideDialog()
                End Try
                trackCancel = Nothing
                ' msg is reused here; after the empty license check it only holds text that
                ' GenerateSlope wrote.
                If msg <> "" Then
                    MsgBox(msg, MsgBoxStyle.OkOnly, m_caption)
                Else
                    Dim pGpUtil2 As IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities
                    ' The output is found by its tag, because FindLayersR keyed each entry by
                    ' TagName. Its FullDataPathFC is opened as a raster, added to the map under
                    ' the entry's name, and then symbolised.
                    Dim pApLayer As ApLayer = cApLayers.GetApLayerByTagName("WshSlope")
                    Dim pInputSlope As IRasterDataset
                    pInputSlope = pGpUtil2.OpenRasterDatasetFromString(pApLayer.FullDataPathFC)
                    ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, pInputSlope, pApLayer.Name, False, False)
                    Call ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pApLayer, False)
                    MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
                End If

            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Fills cApLayers with one input and one output entry, lets the user confirm them through
    ''' FormSlope, and returns the slope measurement chosen there. The result is 0 or whatever
    ''' FindApLayers returns, 1 on cancel and 2 on an exception, with sMsg holding any error text.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef outputMeasurement As String, ByRef sMsg As String) As Integer
        FindLayersR = 0

        Dim pApWork As ApProgWorkmgr = ApConfigWork.apProgMgr
        Dim pApLayer As ApLayer
        Dim frmSlope As FormSlope
        Try
            ' cApLayers is ByRef, so a collection created here is the one OnClick later hands to
            ' GenerateSlope.
            If IsNothing(cApLayers) Then cApLayers = New ApLayers
            pApLayer = cApLayers.Create("RawDEM", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' The output entry is flagged ApLayerCreation.CanCreate, which the input entry is not;
            ' both are keyed by TagName for the later lookup.
            pApLayer = cApLayers.Create("WshSlope", False)
            pApLayer.CanCreate = ApLayer.ApLayerCreation.CanCreate
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' Layout settings passed to FindApLayers: one column, a gap of 5, minimum input and
            ' label widths of 100 and 60, and a 0.8 character-to-width factor.
            Dim cformtitle As String = Me.m_caption
            Dim cConfigNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim helpFilename As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim helptopic As String = Me.m_caption
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iVerifyWhenNull As Integer = 1

            Dim iVerify As Integer = 1
            '
            ' open layers form
            '
            'ApConfig.FindApLayers() requires a form2 so it can hide it before executing
            ' when it completes it sets the form.bCancelled
            'FindApLayers sets frmCanceled = True if form.FormCancel True
            Dim iUseCustForm As Integer = 1
            ' <> 0 then dialogcreated =1
            Dim iUseDescName As Integer
            ' iUseCustForm is 1, so form2 is always a FormSlope and iUseDescName is 1. Later
            ' lines read form2.bCancelled and cast form2 to FormSlope on that basis.
            Dim form2 As ApForm = Nothing
            ' With iUseCustForm fixed at 1, only the Else branch runs, so form2 is a FormSlope and
            ' iUseDescName is 1.
            If iUseCustForm = 0 Then
                form2 = Nothing
            Else
                form2 = New FormSlope()
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If
            ' FindApLayers's return value becomes the function's result unless the cancel check
            ' below replaces it.
            FindLayersR = ApConfig.FindApLayers(cApLayers, cConfigNodeName, sMsg, cformtitle, helpFilename, helptopic, iVerify, iUseCustForm, nCols,
                                             iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, form2, iVerifyWhenNull)
            ' A cancel overrides FindApLayers's result with 1, which OnClick treats as a silent
            ' exit.
            If form2.bCancelled = True Then
                'dialog created and cancel was clicked
                FindLayersR = 1
                GoTo EndRoutine
            Else
                ' The form is read as a FormSlope so that the text of its slope-type combo box
                ' becomes outputMeasurement.
                frmSlope = form2
                outputMeasurement = frmSlope.cboSlopeType.Text
            End If

' The cancel branch jumps here to skip reading the form's slope type.
EndRoutine:
        Catch ex As Exception
            ' Any exception becomes code 2; the prefixed message is what OnClick then shows to the
            ' user.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        Finally
            frmSlope = Nothing
        End Try
    End Function
End Class
