' An ArcMap command that burns stream slopes into a DEM and adds the resulting raster to the map.
' OnClick applies the same checks as the other commands: framework loaded, config loaded, document
' saved and Spatial Analyst licensed. FindLayersR then declares the inputs and outputs: a DEM, a
' stream layer with required FROMELEV and TOELEV fields, a StrSlpDEM raster to create, and an
' EditPoints feature class with ELEVOLD and ELEVNEW. The step size and start elevation are read
' from the config with numeric fallbacks and passed to ArcHydroOp.BurnStreamSlope behind a
' cancellable progress dialog. The returned raster dataset is then added as a layer and
' symbolised.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports System.Runtime.InteropServices
Imports System.Windows.Forms


''' <summary>
''' The Guid must equal ClassId below. Registration derives the CLSID registry key from it.
''' </summary>
<Guid("87817347-dca7-4311-ad11-5cbf274f3f10"), ClassInterface(ClassInterfaceType.None), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdBurnStreamSlope")> Public Class CmdBurnStreamSlope
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    'Registry Functions
    <ComRegisterFunction()> <ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> <ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Builds the HKEY_CLASSES_ROOT\CLSID\{guid} key, where the doubled braces emit literal braces,
    ''' and registers it in the ArcMap commands category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Removes the same key from the ArcMap commands category when the class is unregistered.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "87817347-dca7-4311-ad11-5cbf274f3f10"
    Public Const InterfaceId As String = "3dd9cb89-e28b-4294-9a49-e3227d563e5f"
    Public Const EventsId As String = "e924639f-7c0d-4e1a-ac4f-b2f0ad80000b"
#End Region

    ''' <summary>
    ''' Set in OnCreate and read by the framework and document-saved checks in OnClick.
    ''' </summary>
    Private m_application As IApplication

#Region "Class Constructor"
    ''' <summary>
    ''' The message and tooltip use the full type name, while the caption is the plain title shown
    ''' in dialogs. Exceptions are only traced.
    ''' </summary>
    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Burn Stream Slope"
            m_message = Me.GetType.ToString
            m_toolTip = Me.GetType.ToString
            m_name = Me.GetType.Name 'unique identifier, can be different from class name


        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The command is enabled only for an IMxApplication host. A Nothing hook leaves m_application
    ''' and m_enabled unchanged.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim cApLayers As ApLayers

        Try
            ' The run stops unless the framework is loaded and IsDocumentSaved returns True.
            ' ArcHydroTools.xml is initialised only when it is not already loaded.
            If (ApHydro.ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType().ToString())) Then

                If Not ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ApHydro.ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")

                End If
                If Not (ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False)) Then
                    Return
                End If

            Else
                Return
            End If
            Dim Msg As String
            ' Msg is filled by reference, and non-empty text means the run ends after showing it.
            RasterHelper.CheckSpatialAnalystLicense(Msg)
            If Msg <> "" Then
                MsgBox(Msg, MsgBoxStyle.Information, m_caption)
                Return
            End If

            ' Logging happens only when bit 2 of the debug level is set. For example, level 2 or 6
            ' logs, while level 4 does not.
            If ((ApConfigBasic.ProgDebugLevel And 2) = 2) Then ApHydro.ApConfig.Write2Log(Me.GetType().ToString() & " first time chking XMLFILE is loaded=" & ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)

            Dim sMsg As String = ""
            Dim sReturn As Integer
            ' A result of 1 returns silently, 0 continues, and any other code displays sMsg and
            ' returns.
            sReturn = FindLayersR(cApLayers, sMsg)
            Select Case sReturn
                Case 1
                    Return
                Case 0
                Case Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                    Return
            End Select


            ' The step size comes from the BurnStreamSlope function node. An empty or non-numeric
            ' value falls back to 0.75, so "abc" becomes 0.75. The value then passes through
            ' ParseNumberWithRegionalSettingsDelimiter before use.
            Dim sStepSize As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "BurnStreamSlope", "StepSize", "", "")
            sStepSize = IIf(sStepSize = "", 0.75, sStepSize)
            sStepSize = IIf(IsNumeric(sStepSize), sStepSize, 0.75)
            sStepSize = ApConfigAHT.ParseNumberWithRegionalSettingsDelimiter(sStepSize)


            ' The start elevation is read from the AssignStreamSlope node rather than
            ' BurnStreamSlope. Empty or non-numeric text becomes 10000, and this value is not run
            ' through the regional parsing used for the step size.
            Dim sStartElev As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "AssignStreamSlope", "StartElevation", "", "")
            sStartElev = IIf(sStartElev = "", 10000, sStartElev)
            sStartElev = IIf(IsNumeric(sStartElev), sStartElev, 10000)

            ' A GPMessagesClass is created here so that the AddError call after a failure has a
            ' target.
            Dim pGPMessages As IGPMessages = New GPMessagesClass
            ' The dialog gets the same tracker that is passed to BurnStreamSlope, so pressing
            ' Cancel reaches the running burn.
            Dim pTrackCancel As ITrackCancel = New CancelTracker
            Dim progressDlgFact As IProgressDialogFactory = New ProgressDialogFactory
            Dim progressDlg As IProgressDialog2 = progressDlgFact.Create(pTrackCancel, 0)
            With progressDlg
                .Description = "Burning stream slopes..."
                .Title = m_caption
                .Animation = esriProgressAnimationTypes.esriProgressSpiral
                .CancelEnabled = True
            End With

            Dim pDs As IRasterDataset
            ' The Finally block hides the dialog even when BurnStreamSlope throws. The outer Catch
            ' then shows the exception text.
            Try
                pDs = ArcHydroOp.BurnStreamSlope(cApLayers, sStepSize, sStartElev, pTrackCancel, pGPMessages, Msg)
            Finally
                progressDlg.HideDialog()
            End Try
            pTrackCancel = Nothing


            ' On failure the text goes into pGPMessages with code 2 and is shown to the user, and
            ' the run ends without adding a layer.
            If Msg <> "" Then
                pGPMessages.AddError(2, Msg)
                MsgBox(Msg, MsgBoxStyle.OkOnly, m_caption)
                Return
            End If
            ' The StrSlpDEM entry is typed as Object, so its name is resolved at run time. The
            ' layer is built from the default raster of the returned dataset.
            Dim pApLayer As Object = cApLayers.GetApLayerByTagName("StrSlpDEM")
            ApConfigWork.apProgMgr.pUtils.AddRasterLayer(ApConfigWork.pApp, pDs.CreateDefaultRaster, pApLayer.name, True, True)


            ' ApplySymbology uses the same StrSlpDEM entry, after AddRasterLayer has put the layer
            ' on the map.
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pApLayer, False)


            MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try

    End Sub
    ''' <summary>
    ''' Declares the inputs DEM and Stream, and the outputs StrSlpDEM and EditPoints, then has
    ''' FindApLayers resolve them against the map and the ArcHydroTools.xml node. The result code is
    ''' handed back to OnClick's Select Case, and sMsg carries error text.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer

        FindLayersR = 0

        Dim pApLayer As ApLayer
        Dim pField As ApField
        ' Passed unchanged to FindApLayers as its verify argument.
        Dim iVerify As Integer = 1
        ' iUseCustForm is fixed at 0, so the branch below always leaves oUserForm as Nothing and
        ' iUseDescName at 1.
        Dim iUseCustForm As Integer = 0
        Try

            Dim pApp As ApProgworkMgr = ApConfigWork.apProgMgr
            ' A new collection is created only when the caller passes Nothing. Otherwise the
            ' layers are added to the one supplied.
            If cApLayers Is Nothing Then cApLayers = New ApLayers

            pApLayer = cApLayers.Create("DEM", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("Stream", True)
            With pApLayer.Fields 'different then below
                pField = .Create("FROMELEV", ApField.ApFieldMustExist.Required)
                .Add(pField, pField.TagName)
                pField = .Create("TOELEV", ApField.ApFieldMustExist.Required)
                .Add(pField, pField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' The second argument is False, unlike the DEM and Stream inputs, and apCreate marks
            ' the raster as one to create. CanCreate is set to the same apCreate value straight
            ' after Create.
            pApLayer = cApLayers.Create("StrSlpDEM", False, ApLayer.ApLayerType.apLtRasterLayer, ApLayer.ApLayerCreation.apCreate)
            pApLayer.CanCreate = ApLayer.ApLayerCreation.apCreate
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' This layer is declared as a feature class to create, carrying two system-generated
            ' elevation fields.
            pApLayer = cApLayers.Create("EditPoints", False, ApLayer.ApLayerType.apLtFeatureLayer, ApLayer.ApLayerCreation.apCreateFeatureClass)
            With pApLayer.Fields 'different then below
                pField = .Create("ELEVOLD", ApField.ApFieldMustExist.SystemGenerated)
                .Add(pField, pField.TagName)
                pField = .Create("ELEVNEW", ApField.ApFieldMustExist.SystemGenerated)
                .Add(pField, pField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            Dim oUserForm As ApForm = Nothing
            Dim iUseDescName As Integer = 1
            If iUseCustForm = 0 Then
                oUserForm = Nothing
            Else
                oUserForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' The literal arguments are passed through unchanged. The FindApLayers code becomes
            ' this function's result.
            FindLayersR = ApHydro.ApConfig.FindApLayers(cApLayers, _
                                            ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), _
                                            sMsg, _
                                            m_caption, _
                                            ApHydro.ApConfig.getExePath & helpFileName, _
                                            m_caption, _
                                            iVerify, _
                                            iUseCustForm, _
                                            1, _
                                            5, _
                                            100, _
                                            60, _
                                            0.8, _
                                            iUseDescName, _
                                            oUserForm, _
                                            1)

        Catch ex As Exception


            ' Returning 2 after an exception falls into OnClick's Case Else, which shows sMsg
            ' along with the location tag.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message

        End Try
    End Function
End Class
