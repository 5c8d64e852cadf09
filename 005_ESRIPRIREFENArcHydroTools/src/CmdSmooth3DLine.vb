' Adds an ArcMap command that smooths 3D lines by handing resolved layers to
' ArcHydroOp.Smooth3DLine. A click makes sure the shared Arc Hydro XML configuration is loaded.
' FindLayersR then describes an input "Line3D" layer carrying HYDROID and an output "SmoothLine3D"
' feature class carrying LINE3DID, and ApConfig.FindApLayers binds them. The filled ApLayers
' collection goes to the operation under a cancellable progress dialog, and the text the operation
' returns decides between an error box and a success box. The shared registration helpers put the
' class's CLSID into the ArcMap commands category.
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

<Guid("2d625950-b076-4938-861a-c74dadfd671c"), ClassInterface(ClassInterfaceType.None), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdSmooth3DLine")> Public Class CmdSmooth3DLine
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, so the command appears among ArcMap commands;
    ''' UnregisterFunction below undoes it.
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
        ' The doubled braces are String.Format escapes, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{2d625950-b076-4938-861a-c74dadfd671c} for this class.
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
    '  ClassId:        2d625950-b076-4938-861a-c74dadfd671c	
    '  InterfaceId:    ae67b78a-9703-4f3f-8c36-0e29f7833417	
    '  EventsId:       dfadd0d4-c1d8-4ca4-bfe0-df736d37f5e0	
    '================================================================
    Public Const ClassId As String = "2d625950-b076-4938-861a-c74dadfd671c"
    Public Const InterfaceId As String = "ae67b78a-9703-4f3f-8c36-0e29f7833417"
    Public Const EventsId As String = "dfadd0d4-c1d8-4ca4-bfe0-df736d37f5e0"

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
            m_caption = "Smooth 3D Line"
            m_message = "Smooth 3D Line"
            m_toolTip = "Smooth 3D Line"
            ' GetType returns the runtime type even when called through MyBase, so m_name becomes
            ' "CmdSmooth3DLine".
            m_name = MyBase.GetType.Name 'unique id, non-localizable (e.g. "MyCategory_MyCommand")

        Catch ex As Exception
            ' A failure here is only traced, so construction never throws and the command still
            ' loads with whatever fields were already set.
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub
#End Region

    ''' <summary> 
    ''' Called when the command is created.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        ' With no hook nothing is stored, m_application stays Nothing and the configuration is not
        ' loaded here.
        If Not hook Is Nothing Then

            ' The cast runs before the ArcMap test, so a hook that does not implement IApplication
            ' raises InvalidCastException out of OnCreate.
            m_application = CType(hook, IApplication)

            ' The command is enabled only when hosted by ArcMap (IMxApplication); any other host
            ' leaves it disabled.
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            If (m_enabled = True) Then
                ' The XMLLoaded test means a configuration already loaded by another command is
                ' reused rather than initialised again.
                If Not ApConfig.XMLLoaded(ApConfigAHT.sXMLFileName) Then ApConfig.init(m_application, ApConfigAHT.sXMLFileName)
            End If

        End If

    End Sub

    ''' <summary> 
    ''' Called when the command is clicked.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try

            ' Repeated because OnCreate skips loading when the hook was Nothing or not ArcMap, and
            ' every later step reads this configuration.
            If Not ApConfig.XMLLoaded(ApConfigAHT.sXMLFileName) Then ApConfig.init(m_application, ApConfigAHT.sXMLFileName)
            ' Bit 2 of the debug level turns this log on: a level of 3 gives 3 And 2 = 2 and logs,
            ' a level of 1 gives 0 and does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded(ApConfigAHT.sXMLFileName))

            Dim sMsg As String = ""
            sMsg = Me.GetType.Name & ".Click() is to be implemented."

            Dim cApLayers As New ApLayers
            Dim iReturn As Integer
            Dim sOpMsg As String

            '----------------------------------------------------------
            ' Step 1. Find layers
            '----------------------------------------------------------
            iReturn = FindLayersR(cApLayers, sMsg)
            ' A cancel from the layer dialog ends silently; any other non-success code shows
            ' FindLayersR's message, so the operation never runs without bound layers.
            If iReturn <> enumApFunctionErrorCode.SUCCESS Then
                If iReturn = enumApFunctionErrorCode.CANCELLED Then
                    Exit Sub
                Else
                    ApConfigG.ShowMessage(sMsg)
                    Exit Sub
                End If
            End If

            '----------------------------------------------------------
            ' Step 2. Smooth3DLine
            '----------------------------------------------------------
            Dim pMouseCursor As IMouseCursor = New MouseCursorClass
            pMouseCursor.SetCursor(2) 'Long; 0 = Default pointer; 1 = Arrow pointer
            ApConfigWork.apProgMgr.SetMsg("Smoothing 3D Lines...")

            Dim pProgressDialog2 As IProgressDialog2
            Dim pTrackCancel As ITrackCancel = New CancelTracker
            Dim pProgressDialogFactory As IProgressDialogFactory
            pProgressDialogFactory = New ProgressDialogFactory

            ' The same cancel tracker drives the dialog and is passed to the operation, so
            ' pressing Cancel is what Smooth3DLine observes.
            pProgressDialog2 = pProgressDialogFactory.Create(pTrackCancel, 0)
            pProgressDialog2.Description = "Smoothing 3D lines..."
            pProgressDialog2.Title = m_caption
            pProgressDialog2.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgressDialog2.CancelEnabled = True
            ' The Finally hides the dialog even if Smooth3DLine throws; the exception then reaches
            ' the outer Catch and is shown as a message box.
            Try
                ArcHydroOp.Smooth3DLine(cApLayers, ApConfigBasic.ProgDebugLevel, pTrackCancel, Nothing, sOpMsg)
            Finally
                pProgressDialog2.HideDialog()
            End Try
            pTrackCancel = Nothing

            ' sOpMsg is declared without a value, and VB compares Nothing equal to an empty
            ' string, so the success box appears unless the operation wrote text into it.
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
    ''' Describes the layers Smooth3DLine needs and asks FindApLayers to bind them, returning
    ''' SUCCESS, CANCELLED or ERROR_CODE with sMsg explaining a failure.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer

        Dim iReturn As Integer = enumApFunctionErrorCode.SUCCESS 'Returns,Long: 0=Success; 1=Cancelled; 2=Error. 

        Try
            Dim apProgwMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            ' cApLayers is ByRef, so a collection created here replaces the caller's Nothing.
            If cApLayers Is Nothing Then cApLayers = New ApLayers

            '----------------------------------------------------------------
            ' Input Layers 
            '----------------------------------------------------------------
            Dim pApLayer As ApLayer
            Dim pApField As ApField

            '++++++++++++++++++++++++
            'FeatureClass
            '++++++++++++++++++++++++
            pApLayer = cApLayers.Create("Line3D", True)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.FIELD_MUSTBE_EXISTING)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)
            '++++++++++++++++++++++++
            'FeatureClass
            '++++++++++++++++++++++++
            pApLayer = cApLayers.Create("SmoothLine3D", False, ApLayer.ApLayerType.LAYERTYPE_FEATURECLASS, ApLayer.ApLayerCreation.LAYER_VIEW_NEEDED_TO_CREATE)
            With pApLayer.Fields
                pApField = .Create("LINE3DID", ApField.ApFieldMustExist.FIELD_MUSTBE_EXISTING_IF_CREATED)
                .Add(pApField, pApField.TagName)
            End With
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
            ' With iUseCustForm fixed at 0, frm stays Nothing and FindApLayers receives no custom
            ' form while iUseDescName keeps its value of 1.
            If iUseCustForm = 0 Then
                frm = Nothing
            Else
                frm = New ApUserForm
                If iUseCustForm = 1 Then iUseDescName = 1 Else iUseDescName = 0
            End If
            ' The node name comes from the same XML file loaded in OnClick, and FindApLayers'
            ' return code becomes this function's result unchanged.
            iReturn = ApConfig.FindApLayers(cApLayers, ApConfigWork.GetConfigNodeName(ApConfigAHT.sXMLFileName), sMsg, sTitle, _
                                            sHelpFileFullPath, sDlgCaption, iVerify, iUseCustForm, nCols, _
                                            iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, frm, enumApFunctionErrorCode.GPTOOL)

        Catch ex As Exception
            ' Any exception becomes ERROR_CODE, and OnClick shows the prefixed message because the
            ' code is neither SUCCESS nor CANCELLED.
            iReturn = enumApFunctionErrorCode.ERROR_CODE
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        Return iReturn

    End Function

End Class
