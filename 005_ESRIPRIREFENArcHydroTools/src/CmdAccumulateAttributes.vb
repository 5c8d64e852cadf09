' Runs the Accumulate Attributes command inside ArcMap. It registers itself as a COM command and
' is enabled only when hosted by ArcMap. On click it gathers choices from FormAccumulateAttributes
' and hands them to ArcHydroOp.AccumulateAttributes. OnCreate keeps the hook in m_application and
' loads the ArcHydroTools configuration once, and OnClick repeats that check before reading
' configuration values. Control then runs from the network analysis extension lookup, through the
' modal form, to resolving layer and field names against the focus map, and ends in the
' accumulation call under a cancellable progress dialog.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApHydro
Imports ApConfig = ESRI.PRIREFEN.ArcHydroTools.ApConfigAHT
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.EditorExt

<ComClass(CmdAccumulateAttributes.ClassId, CmdAccumulateAttributes.InterfaceId, CmdAccumulateAttributes.EventsId), _
    ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdAccumulateAttributes")> _
Public Class CmdAccumulateAttributes
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs feed the ComClass attribute above, and the class GUID also becomes the CLSID key
    ''' used during category registration.
    ''' </summary>
    Public Const ClassId As String = "98a95339-9982-4b7c-84cc-9c9bb6c1cf65"
    Public Const InterfaceId As String = "016528fe-1780-48ed-808a-4bb54930286a"
    Public Const EventsId As String = "35dd0977-8e35-4556-9862-23d4536a5717"
#End Region

#Region "COM Registration Function(s)"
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

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces emit literal braces, so a GUID such as 98a95339-... yields
        ' HKEY_CLASSES_ROOT\CLSID\{98a95339-...}. Registering that key under MxCommands lists the
        ' class as an ArcMap command.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
        'Add any ArcGIS Category registrations here

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Mirrors the registration, so unregistering removes the class from the MxCommands
        ' category.
        MxCommands.Unregister(regKey)
        'Add any ArcGIS Category unregistrations here

    End Sub

#End Region

#Region "Class Constructor"
    ''' <summary>
    ''' Sets the text ArcMap shows for the command; a failure here is only traced, so construction
    ''' still succeeds.
    ''' </summary>
    Public Sub New()
        Try
            Me.m_category = "Arc Hydro Tools" 'localizable text
            Me.m_caption = "Accumulate Attributes" 'localizable text
            Me.m_message = "Accumulate values in a numeric field" 'localizable text
            Me.m_toolTip = "Accumulate Attributes" 'localizable text
            ' GetType returns the runtime type, so the name is CmdAccumulateAttributes.
            Me.m_name = MyBase.GetType().Name

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Host application kept from OnCreate; OnClick reads its document for the focus map and passes
    ''' it to the form and to configuration init.
    ''' </summary>
    Private m_application As IApplication

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The cast happens before the ArcMap test below, so the hook must implement
            ' IApplication for OnCreate to get that far.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            If m_enabled Then
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    'init application configuation from the ArcHydroTools.xml file
                    ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim myAccoumulateAttributesForm As FormAccumulateAttributes
        Dim Operation As ApConfigAHT.ApSummarizeOperation
        Dim pProDlg As IProgressDialog2
        Try
            Dim msg As String

            ' Checked again because ProgDebugLevel and other ApConfig values are read right after;
            ' init is skipped once the XML is loaded.
            If Not ApConfig.XMLLoaded(ApConfig.XMLFileName) Then
                'init application configuation from the ArcHydroTools.xml file
                ApConfig.init(m_application, ApConfig.XMLFileName, True, "ApR", "")
            End If
            ' Bit test: the log line is written only when the timing bit is set in ProgDebugLevel,
            ' whatever other debug bits are on.
            If (ApConfig.ProgDebugLevel And ApConstant.apDebugTimingFuncCall) = ApConstant.apDebugTimingFuncCall Then
                ApConfig.Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded(ApConfig.XMLFileName), False, -1, True, "", Nothing)
            End If

            ' Get the NetworkAnalysisExt extension
            Dim eaUID As UID = New UIDClass
            Dim eaExt As INetworkAnalysisExt
            Dim pGNet As IGeometricNetwork

            ' Looks up the utility network analysis extension by its ProgID; without it the
            ' command stops before the form is shown.
            eaUID.Value = "esriEditorExt.UtilityNetworkAnalysisExt"
            eaExt = ApConfigWork.apProgMgr.pApp.FindExtensionByCLSID(eaUID)
            If eaExt Is Nothing Then
                MsgBox("NetworkAnalysisExt is not loaded!", MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            Else
                ' With no networks loaded, pGNet stays Nothing and is still passed to the form and
                ' to the accumulation call.
                If eaExt.NetworkCount > 0 Then
                    pGNet = eaExt.CurrentNetwork
                End If
                myAccoumulateAttributesForm = New FormAccumulateAttributes(m_application, pGNet)
                myAccoumulateAttributesForm.ShowDialog()

            End If

            ' Exit Sub inside Try still runs the Finally block, which clears the form reference.
            If myAccoumulateAttributesForm Is Nothing Then Exit Sub
            If myAccoumulateAttributesForm.bCancelled Then
                myAccoumulateAttributesForm = Nothing
                Exit Sub
            End If
            ' Each option button maps to one summary operation. If several were checked the last
            ' test wins, and if none is checked, Operation keeps its default enum value.
            If myAccoumulateAttributesForm.optSum.Checked Then Operation = ApConfigAHT.ApSummarizeOperation.ApSum
            If myAccoumulateAttributesForm.optMin.Checked Then Operation = ApConfigAHT.ApSummarizeOperation.ApMin
            If myAccoumulateAttributesForm.optMax.Checked Then Operation = ApConfigAHT.ApSummarizeOperation.ApMax
            If myAccoumulateAttributesForm.optCount.Checked Then Operation = ApConfigAHT.ApSummarizeOperation.ApCount
            If myAccoumulateAttributesForm.optAverage.Checked Then Operation = ApConfigAHT.ApSummarizeOperation.ApAverage
            If myAccoumulateAttributesForm.optMedian.Checked Then Operation = ApConfigAHT.ApSummarizeOperation.ApMedian
            If myAccoumulateAttributesForm.optMode.Checked Then Operation = ApConfigAHT.ApSummarizeOperation.ApMode
            If myAccoumulateAttributesForm.optStandardDeviation.Checked Then Operation = ApConfigAHT.ApSummarizeOperation.ApStandardDeviation
            If myAccoumulateAttributesForm.optWeightAvg.Checked Then Operation = ApConfigAHT.ApSummarizeOperation.ApWeightedAverage
            Dim pApLayers As ApLayers
            pApLayers = New ApLayers
            Dim bUseSelectionSet As Boolean = myAccoumulateAttributesForm.chkUseSelected.Checked
            Dim pMap As IMap
            ' The focus map is the one whose layers the names below are matched against.
            pMap = (CType(m_application.Document, IMxDocument)).FocusMap
            Dim fLayer As String
            Dim aLayer As String
            Dim bLayer As String
            Dim pNetworkFCLayer As IFeatureLayer
            Dim pSourceFCLayer As IFeatureLayer
            Dim pSourceFC As IFeatureClass
            Dim pTargetFCLayer As IFeatureLayer

            Dim pNextdownField As String
            Dim pSourceField As String
            Dim pTargetField As String
            Dim pWeightedAvgField As String

            ' Network mode takes the layer from cboNetworkFC and leaves pNextdownField Nothing;
            ' otherwise the next-down layer and its field name describe connectivity.
            If myAccoumulateAttributesForm.radNetwork.Checked Then
                fLayer = myAccoumulateAttributesForm.cboNetworkFC.Text
            Else
                fLayer = myAccoumulateAttributesForm.cboNextDownFC.Text
                pNextdownField = myAccoumulateAttributesForm.cboNextDownField.Text
            End If
            ' Network and target layers are found by layer name, while the source layer is matched
            ' by its feature class alias.
            pNetworkFCLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByName(pMap, fLayer, False)

            aLayer = myAccoumulateAttributesForm.cboSourceFC.Text
            pSourceFCLayer = ApConfigAHT.ReturnLayerByFeatureClassAliasName(pMap, aLayer)
            ' A Nothing layer here raises an exception, which the Catch block shows as a message
            ' box.
            pSourceFC = pSourceFCLayer.FeatureClass
            pSourceField = myAccoumulateAttributesForm.cboSourceField.Text

            bLayer = myAccoumulateAttributesForm.cboTargetFC.Text
            pTargetFCLayer = ApConfigWork.pApProgMgr.pUtils.GetpLayerByName(pMap, bLayer, False)

            pTargetField = myAccoumulateAttributesForm.cboTargetField.Text

            pWeightedAvgField = myAccoumulateAttributesForm.cboWeightedAvgField.Text

            ' The same tracker is given to the progress dialog and to AccumulateAttributes, tying
            ' the dialog's Cancel button to the operation.
            Dim pTrackCancel As ITrackCancel = New CancelTracker
            Dim pProgDlgFact As IProgressDialogFactory = New ProgressDialogFactory
            pProDlg = pProgDlgFact.Create(pTrackCancel, ApConfigWork.pApp.hWnd)

            pProDlg.Description = "Accumulating attributes..."
            pProDlg.Title = m_caption
            pProDlg.Animation = esriProgressAnimationTypes.esriProgressGlobe
            pProDlg.CancelEnabled = True

            ' radNetwork.Checked tells the operation which connectivity inputs apply; msg is read
            ' afterward to decide what to report.
            ArcHydroOp.AccumulateAttributes(pMap, ApConfigWork.apProgMgr, myAccoumulateAttributesForm.radNetwork.Checked, _
                         pNetworkFCLayer, pGNet, pNextdownField, pSourceFC, pSourceField, _
                         pTargetFCLayer, pTargetField, pWeightedAvgField, bUseSelectionSet, Operation, pTrackCancel, Nothing, msg)

            pProDlg.HideDialog()
            pTrackCancel = Nothing

            ' An unset msg compares equal to "" in Visual Basic, so only non-empty text is
            ' reported in place of the success message.
            If msg <> "" Then
                MsgBox(msg, MsgBoxStyle.OkOnly, m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
            End If


        Catch ex As Exception
            ' The dialog may not exist yet if the failure came earlier, hence the Nothing check.
            If pProDlg IsNot Nothing Then pProDlg.HideDialog()
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)

        Finally
            myAccoumulateAttributesForm = Nothing

        End Try
    End Sub


End Class
