' Adds an ArcMap command that computes basin length by handing a set of resolved layers to
' ArcHydroOp.BasinLength. OnClick runs a fixed chain of gates: the Ap framework is loaded, the
' tool configuration is loaded, the document passes the saved check, Spatial Analyst is licensed,
' and the layers are found. Any failing gate ends the click before processing starts. FindLayersR
' builds the layer and field descriptions and returns the status from ApConfig.FindApLayers, which
' OnClick interprets. The operation runs behind a cancelable progress dialog, and its message
' string decides whether the user sees that text or a success note.
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro


''' <summary>
''' The COM class, interface and events identifiers come from the constants below, so editing any of
''' them gives the command a new COM identity that existing registrations no longer match.
''' </summary>
<ComClass(cmdBasinLength.ClassId, cmdBasinLength.InterfaceId, cmdBasinLength.EventsId), ProgId("ESRI.PRIREFEN.ArcHydroTools.cmdBasinLength")> _
Public Class cmdBasinLength
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registration 
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Unregistration 
        ArcGISCategoryUnregistration(registerType)
    End Sub
#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are format escapes, so the key ends in the class GUID wrapped in a
        ' single pair of braces; MxCommands.Register then adds that class to the ArcMap commands
        ' category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Const ClassId As String = "e0306320-758d-45fe-bfb5-e12492e35111"
    Public Const InterfaceId As String = "c3fd12fe-2abc-4780-aa56-3bcbf94d5d81"
    Public Const EventsId As String = "905de9d5-775a-4a1b-85ae-3a3464299fc9"
    Private m_application As IApplication

    Public Sub New()

        MyBase.New()

        Try
            m_category = "Arc Hydro Tools" 'localizable string 
            m_caption = "Basin Length"  'localizable string 
            m_message = m_caption 'localizable text 
            m_toolTip = m_caption 'localizable text
            m_name = Me.GetType().Name
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The hook is cast to IApplication without a check, but the command is enabled only when the
    ''' hook is also an ArcMap application (IMxApplication); a Nothing hook leaves both
    ''' m_application and m_enabled unchanged.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            If (TypeOf hook Is IMxApplication) Then
                m_enabled = True
            Else
                m_enabled = False
            End If


        End If


    End Sub
    Public Overrides Sub OnClick()
        Try
            If Not ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType().ToString) Then
                Exit Sub
            End If
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            End If
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then
                Exit Sub
            End If
            ' This log line is written only when bit 2 of the debug level is set: level 3 gives 3
            ' And 2 = 2 and logs, while level 1 gives 0 and does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
            End If
            ' VB compares an unassigned String as equal to "", so sMsg passes the test below
            ' unless the license check writes text into it; the same variable later carries the
            ' result of BasinLength.
            Dim sMsg As String
            'Call the Sub for Checking Spatial Analyst
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            Dim m2Msg As String = ""
            Dim cApLayers As ApLayers
            ' A status of 0 continues and 1 ends the click without any message. Any other value,
            ' including the 2 that FindLayersR sets after an exception, shows m2Msg.
            Dim lret As Integer = FindLayersR(cApLayers, m2Msg)
            If lret = 1 Then Exit Sub
            If lret <> 0 Then
                ApConfigG.ShowMessage(m2Msg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                Exit Sub
            End If



            ' The same tracker goes to the progress dialog and to BasinLength, which links the
            ' dialog's Cancel button to the running operation.
            Dim pTrackCancel As ITrackCancel = New CancelTracker
            Dim pProgDlgFact As IProgressDialogFactory = New ProgressDialogFactory
            Dim pProgDlg As IProgressDialog2 = pProgDlgFact.Create(pTrackCancel, 0)
            pProgDlg.Description = "Generating basin length..."
            pProgDlg.Title = m_caption
            pProgDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgDlg.CancelEnabled = True
            Dim pMessage As IGPMessages = Nothing


            ' The Finally hides the dialog even when BasinLength throws; the exception then
            ' reaches the outer Catch and is shown in a message box.
            Try
                ArcHydroOp.BasinLength(cApLayers, pTrackCancel, pMessage, sMsg)
            Finally
                pProgDlg.HideDialog()
            End Try

            'Return the output
            pTrackCancel = Nothing
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
        Exit Sub


    End Sub

    ''' <summary>
    ''' Describes every layer the operation uses and has FindApLayers resolve them. cApLayers is
    ''' ByRef and is created here when it is Nothing, so the caller receives the filled collection,
    ''' and sMsg returns any error text.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim lcountl As Long = DateAndTime.Now.Ticks
        FindLayersR = 0
        Dim pApLayer As ApLayer
        Dim pApField As ApField
        Dim iUseCustForm As Integer = 0
        Try
            Dim ApDoc As ApDocument = ApConfigWork.apProgMgr
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            '=============================================================
            pApLayer = cApLayers.Create("BasinLengthGrid", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("DrainageArea", True)
            With pApLayer.Fields()
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.AFM_EXIST)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' BasinLengthPoint must already have DRAINID and SRCTYPE, the same fields that
            ' cmdBasinLengthPoints marks as required on the layer it builds under this tag.
            pApLayer = cApLayers.Create("BasinLengthPoint", True)
            With pApLayer.Fields()
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.AFM_EXIST)
                .Add(pApField, pApField.TagName)
                pApField = .Create("SRCTYPE", ApField.ApFieldMustExist.AFM_EXIST)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)


            ' Unlike the three entries above, this one is created with False, as a feature class
            ' with dynamic-source creation. Its HYDROID, DRAINID and LENGTHMI fields are
            ' AFM_REQUIRED rather than AFM_EXIST.
            pApLayer = cApLayers.Create("BasinLength", False, ApLayer.ApLayerType.AGT_FEATURECLASS, ApLayer.ApLayerCreation.AVT_DYNSOURCE)
            With pApLayer.Fields()
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.AFM_REQUIRED)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.AFM_REQUIRED)
                .Add(pApField, pApField.TagName)
                pApField = .Create("LENGTHMI", ApField.ApFieldMustExist.AFM_REQUIRED)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            Dim sCaption As String = m_caption
            Dim sConfigNode As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sInfo As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim pApUserForm As ApForm = Nothing
            ' iUseCustForm is 0, so no user form is built and iUseDescName stays 1. The other branches
            ' apply only if iUseCustForm is changed.
            If iUseCustForm = 0 Then
                pApUserForm = Nothing
            Else
                pApUserForm = New ApUserForm()
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If
            FindLayersR = ApConfig.FindApLayers(cApLayers, sConfigNode, sMsg, sCaption, sHelpFile, sInfo, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pApUserForm, 1)
            Exit Function
        Catch ex As Exception
            ' The exception text, behind a fixed prefix, reaches the user through
            ' ApConfigG.ShowMessage in OnClick because 2 is neither 0 nor 1.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
    End Function
    

End Class
