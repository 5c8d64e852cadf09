' Adds the ArcMap command that produces basin length points. It checks the Ap framework, the
' configuration, the saved document and the Spatial Analyst license, then builds and resolves a
' layer description and passes it to ExtractParams.BasinLengthPoints behind a cancelable progress
' dialog. FindLayersR fills the description and returns the status from ApConfig.FindApLayers,
' which OnClick turns into a silent stop, an error message or a run. The ApConfig alias binds
' every ApConfig reference here to the ApHydro class, whatever the other imported namespaces
' contain.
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
Imports ESRI.PRIREFEN.WshpTools
Imports ApConfig = ESRI.PRIREFEN.ApHydro.ApConfig
Imports System.IO


<ComClass(cmdBasinLengthPoints.ClassId, cmdBasinLengthPoints.InterfaceId, cmdBasinLengthPoints.EventsId), ProgId("ESRI.PRIREFEN.ArcHydroTools.cmdBasinLengthPoints")> _
Public Class cmdBasinLengthPoints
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
        ' The "{{" and "}}" are escaped braces, so the key holds the GUID inside one pair of
        ' braces before MxCommands.Register adds the class to the ArcMap commands category.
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
    ''' These constants feed the ComClass attribute, so changing one changes the command's COM
    ''' identity and breaks existing registrations.
    ''' </summary>
    Public Const ClassId As String = "abb2b7d2-97fb-4453-86be-3695a804c91d"
    Public Const InterfaceId As String = "8f87d8f8-94ed-4553-808a-e929697c6024"
    Public Const EventsId As String = "822f5a7b-7c06-4385-9f62-bdbe05f2e145"
    Private m_application As IApplication


    Public Sub New()

        MyBase.New()

        Try
            m_category = "Arc Hydro Tools" 'localizable string 
            m_caption = "Basin Length Points"  'localizable string 
            m_message = m_caption 'localizable text 
            m_toolTip = m_caption 'localizable text
            m_name = Me.GetType().Name
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The command is enabled only when the hook is an ArcMap application (IMxApplication), and
    ''' other hosts get a disabled command; a Nothing hook changes nothing.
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
            ' Logging needs bit 2 of the debug level: level 6 gives 6 And 2 = 2 and logs, while
            ' level 4 gives 0.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
            End If
            ' An unassigned String equals "" in VB comparisons, so sMsg passes unless the license
            ' check writes text into it; the variable is reused for the message from
            ' BasinLengthPoints.
            Dim sMsg As String
            'Call the Sub for Checking Spatial Analyst
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If


            Dim m2Msg As String = ""
            Dim cApLayers As ApLayers
            ' A status of 0 continues and 1 returns without a message. Anything else, such as 2
            ' after an exception in FindLayersR, shows m2Msg.
            Dim lret As Integer = FindLayersR(cApLayers, m2Msg)
            If lret = 1 Then Exit Sub
            If lret <> 0 Then
                ApConfigG.ShowMessage(m2Msg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                Exit Sub
            End If



            ' The tracker is shared by the dialog and BasinLengthPoints, so the dialog's Cancel
            ' button reaches the running operation.
            Dim pTrackCancel As ITrackCancel = New CancelTracker
            Dim pProgDlgFact As IProgressDialogFactory = New ProgressDialogFactory
            Dim pProgDlg As IProgressDialog2 = pProgDlgFact.Create(pTrackCancel, 0)
            pProgDlg.Description = "Generating basin length points..."
            pProgDlg.Title = m_caption
            pProgDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgDlg.CancelEnabled = True
            Dim pMessage As IGPMessages = Nothing


            ' HideDialog sits in the Finally so an exception from BasinLengthPoints never leaves
            ' the dialog on screen; the outer Catch then reports it.
            Try
                ExtractParams.BasinLengthPoints(cApLayers, pTrackCancel, pMessage, sMsg)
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
    ''' Builds this command's ApLayers description and lets FindApLayers resolve it, returning its
    ''' status or 2 on an exception. cApLayers is ByRef and is created when it is Nothing, so the
    ''' caller gets the filled collection.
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
            ' Layers and fields are keyed by their TagName, and each layer's fields are added
            ' before the layer joins the collection.
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("DrainageArea", True)
            With pApLayer.Fields()
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.AFM_EXIST)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' LongestFlowPath needs an existing DRAINID field. Here it takes the place of the
            ' BasinLengthPoint input that cmdBasinLength uses.
            pApLayer = cApLayers.Create("LongestFlowPath", True)
            With pApLayer.Fields()
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.AFM_EXIST)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)


            ' BasinLengthPoint is created with False, as a feature class with dynamic-source
            ' creation. Its HYDROID, DRAINID and SRCTYPE fields are AFM_REQUIRED, unlike the
            ' AFM_EXIST fields above, and they match what cmdBasinLength expects to exist.
            pApLayer = cApLayers.Create("BasinLengthPoint", False, ApLayer.ApLayerType.AGT_FEATURECLASS, ApLayer.ApLayerCreation.AVT_DYNSOURCE)
            With pApLayer.Fields()
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.AFM_REQUIRED)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.AFM_REQUIRED)
                .Add(pApField, pApField.TagName)
                pApField = .Create("SRCTYPE", ApField.ApFieldMustExist.AFM_REQUIRED)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' These layout values are passed to FindApLayers: one column, a gap of 5, minimum
            ' widths of 100 for inputs and 60 for labels, a 0.8 character-to-width factor and
            ' iVerify set to 1.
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
            ' iUseCustForm is 0, so no form is created and iUseDescName stays 1.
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
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
    End Function

End Class
