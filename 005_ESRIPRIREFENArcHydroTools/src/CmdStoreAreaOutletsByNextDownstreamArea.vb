' Adds an ArcMap command that stores area outlets by the next-downstream-area method through
' ArcHydroOp.StoreAreaOutletsByNextDownstreamArea. On a click it ensures the Arc Hydro XML
' configuration is loaded. FindLayersR then describes one "Area" feature class whose HYDROID,
' NEXTDOWNID and JUNCTIONID fields must all exist, and ApConfig.FindApLayers binds it. The bound
' ApLayers collection is passed to the operation while a cancellable progress dialog is shown, and
' any text the operation returns is displayed in place of the success message. COM registration
' places the class's CLSID in the ArcMap commands category.
Imports System
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ArcHydroTools.ApConfigAHT
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework


<Guid("e8f72c53-561e-449d-af30-44a838c7ff3f"), ClassInterface(ClassInterfaceType.None), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdStoreAreaOutletsByNextDownstreamArea")> Public Class CmdStoreAreaOutletsByNextDownstreamArea
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called during COM registration of the assembly; without it the command would not be listed
    ''' among ArcMap commands.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> Public Shared Sub RegisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' String.Format turns the doubled braces into literal ones, giving
        ' HKEY_CLASSES_ROOT\CLSID\{e8f72c53-561e-449d-af30-44a838c7ff3f}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region


    '================================================================
    ' GUIDs
    '  ClassId:        e8f72c53-561e-449d-af30-44a838c7ff3f	
    '  InterfaceId:    e0e06e6b-a67a-4c95-863f-e593082a50a3	
    '  EventsId:       561edd78-9261-497c-b17a-f70114232254	
    '================================================================
    Public Const ClassId As String = "e8f72c53-561e-449d-af30-44a838c7ff3f"
    Public Const InterfaceId As String = "e0e06e6b-a67a-4c95-863f-e593082a50a3"
    Public Const EventsId As String = "561edd78-9261-497c-b17a-f70114232254"

    '================================================================
    'member vars
    '================================================================
    Private m_application As IApplication


#Region "Constructor"

    ''' <summary> 
    ''' Constructor.
    ''' </summary>
    Public Sub New()

        Try

            m_category = "Arc Hydro Tools"
            m_caption = "Next Downstream Area Method"
            m_message = "Store the ID of the junction that represents the outlet of an area."
            m_toolTip = "Store Area Outlets..."
            ' GetType reports the runtime type through MyBase too, so the name is
            ' "CmdStoreAreaOutletsByNextDownstreamArea".
            m_name = MyBase.GetType.Name 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

        Catch ex As Exception
            ' Errors are only traced, so creating the command never fails outright.
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub
#End Region

    ''' <summary> 
    ''' Called when the command is created.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        If Not hook Is Nothing Then

            ' The hook is cast before the ArcMap check, so a non-IApplication hook throws
            ' InvalidCastException from OnCreate.
            m_application = CType(hook, IApplication)

            ' Only ArcMap (IMxApplication) enables the command; other hosts leave it disabled and
            ' skip loading the configuration.
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            If (m_enabled = True) Then
                ' Skipped when the XML is already loaded, so several commands can share one loaded
                ' configuration.
                If Not ApConfig.XMLLoaded(ApConfigAHT.sXMLFileName) Then ApConfig.init(m_application, ApConfigAHT.sXMLFileName)
            End If

        End If

    End Sub

    ''' <summary> 
    ''' Called when the command is clicked.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try

            ' Needed because OnCreate does not load the configuration when it had no hook or a
            ' non-ArcMap host.
            If Not ApConfig.XMLLoaded(ApConfigAHT.sXMLFileName) Then ApConfig.init(m_application, ApConfigAHT.sXMLFileName)
            ' Logs only when bit 2 of the debug level is set: level 6 gives 6 And 2 = 2 and logs,
            ' level 4 gives 0 and does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded(ApConfigAHT.sXMLFileName))

            Dim sMsg As String = ""

            Dim cApLayers As New ApLayers
            Dim iReturn As Integer
            Dim sOpMsg As String

            '----------------------------------------------------------
            ' Step 1. Find layers
            '----------------------------------------------------------
            iReturn = FindLayersR(cApLayers, sMsg)
            ' Cancelling the layer dialog returns quietly; any other failure shows sMsg and stops
            ' before the operation is run.
            If iReturn <> enumApFunctionErrorCode.SUCCESS Then
                If iReturn = enumApFunctionErrorCode.CANCELLED Then
                    Exit Sub
                Else
                    ApConfigG.ShowMessage(sMsg)
                    Exit Sub
                End If
            End If

            '----------------------------------------------------------
            ' Step 2. StoreAreaOutletsByNextDownstreamArea
            '----------------------------------------------------------
            Dim pMouseCursor As IMouseCursor = New MouseCursorClass
            pMouseCursor.SetCursor(2) 'Long; 0 = Default pointer; 1 = Arrow pointer
            ApConfigWork.apProgMgr.SetMsg("Storing Area Outlets based on Next Downstream Area...")

            Dim pProgressDialog2 As IProgressDialog2
            Dim pTrackCancel As ITrackCancel = New CancelTracker
            Dim pProgressDialogFactory As IProgressDialogFactory
            pProgressDialogFactory = New ProgressDialogFactory

            ' The dialog and the operation share pTrackCancel, so the dialog's Cancel button
            ' reaches the running operation.
            pProgressDialog2 = pProgressDialogFactory.Create(pTrackCancel, 0)
            pProgressDialog2.Description = "Storing area outlets using next downstream area method..."
            pProgressDialog2.Title = m_caption
            pProgressDialog2.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgressDialog2.CancelEnabled = True
            ' HideDialog in the Finally closes the progress dialog even when the operation throws;
            ' the outer Catch then reports the exception.
            Try
                ' Besides throwing, the operation reports problems by filling sOpMsg; the debug
                ' level is forwarded alongside the layers.
                ArcHydroOp.StoreAreaOutletsByNextDownstreamArea(cApLayers, ApConfigBasic.ProgDebugLevel, pTrackCancel, Nothing, sOpMsg)
            Finally
                pProgressDialog2.HideDialog()
            End Try
            pTrackCancel = Nothing

            ' An untouched sOpMsg is Nothing, which VB treats as equal to "", so the success box
            ' is shown unless the operation set text.
            If sOpMsg <> "" Then
                MsgBox(sOpMsg, , m_caption)
                Exit Sub
            Else
                MsgBox(m_caption & " successfully completed.", , m_caption)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the one-layer request for the Area feature class and lets FindApLayers bind it,
    ''' returning SUCCESS, CANCELLED or ERROR_CODE with sMsg filled on failure.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer

        Dim iReturn As Integer = enumApFunctionErrorCode.SUCCESS 'Returns,Long: 0=Success; 1=Cancelled; 2=Error. 

        Try
            Dim apProgwMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            ' Being ByRef, a collection created here is the one the caller goes on to use.
            If cApLayers Is Nothing Then cApLayers = New ApLayers

            '----------------------------------------------------------------
            ' Input Layers 
            '----------------------------------------------------------------
            Dim pApLayer As ApLayer
            Dim pApField As ApField

            '++++++++++++++++++++++++
            'FeatureClass
            '++++++++++++++++++++++++
            pApLayer = cApLayers.Create("Area", True)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.FIELD_MUSTBE_EXISTING)
                .Add(pApField, pApField.TagName)

                pApField = .Create("NEXTDOWNID", ApField.ApFieldMustExist.FIELD_MUSTBE_EXISTING)
                .Add(pApField, pApField.TagName)

                pApField = .Create("JUNCTIONID", ApField.ApFieldMustExist.FIELD_MUSTBE_EXISTING)
                .Add(pApField, pApField.TagName)
            End With
            ' The layer is keyed by its TagName, "Area", within cApLayers.
            cApLayers.Add(pApLayer, pApLayer.TagName)

            '----------------------------------------------------------------
            'Step 2. Find input layers with above information
            '----------------------------------------------------------------
            Dim iUseCustForm As Integer = 0

            Dim sTitle As String = Me.m_caption
            Dim sHelpFileFullPath As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sDlgCaption As String = Me.m_caption
            Dim iVerify As Integer = enumApLayerFindMode.VIEW_NONFC_DB_ONLY
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1

            Dim frm As ApForm = Nothing
            ' iUseCustForm is 0, so frm remains Nothing and the else branch does not run.
            If iUseCustForm = 0 Then
                frm = Nothing
            Else
                frm = New ApUserForm
                If iUseCustForm = 1 Then iUseDescName = 1 Else iUseDescName = 0
            End If
            ' The config node name is derived from the same XML loaded in OnClick, and the return
            ' code is passed back unchanged.
            iReturn = ApConfig.FindApLayers(cApLayers, ApConfigWork.GetConfigNodeName(ApConfigAHT.sXMLFileName), sMsg, sTitle, _
                                            sHelpFileFullPath, sDlgCaption, iVerify, iUseCustForm, nCols, _
                                            iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, frm, enumApFunctionErrorCode.GPTOOL)

        Catch ex As Exception
            ' Exceptions become ERROR_CODE; OnClick then shows this prefixed message through
            ' ApConfigG.ShowMessage.
            iReturn = enumApFunctionErrorCode.ERROR_CODE
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        Return iReturn

    End Function

End Class
