Imports ESRI.PRIREFEN
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ESRI.PRIREFEN.ApHydro.ApConfig

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display

Imports System.Runtime.InteropServices

''' <summary>
''' Drainage area centroid
''' </summary>
''' <remarks></remarks>
<ComClass(CmdDrainageAreaCentroid.ClassId, CmdDrainageAreaCentroid.InterfaceId, CmdDrainageAreaCentroid.EventsId)> _
<ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdDrainageAreaCentroid")> _
Public Class CmdDrainageAreaCentroid
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs are the COM identity of this command. Changing any of them registers
    ''' it as a different COM class.
    ''' </summary>
    Public Const ClassId As String = "744c1fcc-d857-4b57-a250-a2d9a607ef1c"
    Public Const InterfaceId As String = "7a2cefb0-f39d-4c60-b979-7805588dc491"
    Public Const EventsId As String = "65d52e5b-7844-46ef-a817-5d1ce3915004"
#End Region

    Private m_application As IApplication

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    '''  Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces in String.Format, so the key takes the
        ' registry form HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Unregister below must be given the same key that was registered here, or the ArcMap
        ' command category entry is left behind.
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    '''  Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' initialize 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Drainage Area Centroid"
            m_message = m_caption
            m_toolTip = m_caption
            m_name = Me.GetType().Name

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' OnCreate event
    ''' </summary>
    ''' <param name="hook"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then Exit Sub
        ' The cast runs before the host check. A hook that is not an IApplication throws here
        ' instead of just leaving the command disabled.
        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If

        If (m_enabled) Then

        End If


    End Sub
    ''' <summary>
    ''' OnClick event
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()
        Dim sError As String
        Dim lErr, iReply As Integer
        Dim pApLayers As ApLayers
        Try
            'AppLoaded is set True is ap application has been loaded 
            If ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType().ToString()) = False Then Exit Sub
            ' The configuration XML is loaded only on the first click that finds it missing.
            ' Later clicks reuse what is already loaded.
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ProgDebugLevel)
            ' This runs before any layer lookup, so nothing is searched for or created while
            ' this check fails.
            If apProgMgr.pUtils.IsDocumentSaved(m_application, , m_caption) = False Then Exit Sub
            ' Only bit 2 of ProgDebugLevel controls this log line. For example, level 3 logs
            ' it and level 1 does not.
            If (ProgDebugLevel And 2) = 2 Then
                Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"))
            End If

            Dim sMsg As String = ""

            ' A result of 0 means the layers were resolved. A result of 1 ends the command
            ' silently. Any other value shows sMsg, which FindLayersR fills together with code
            ' 2 when it catches an exception.
            iReply = FindLayersR(pApLayers, sMsg)
            Select Case iReply
                Case 1
                    'cancel or error opccured.  
                    Exit Sub
                Case 0

                Case Else
                    ShowMessage(sMsg)
                    Exit Sub
            End Select

            ' The same tracker is given to the dialog and to DrainageAreaCentroid, so the
            ' dialog's cancel button can stop the run. The 0 means the dialog has no owner
            ' window.
            Dim pcancelTracker As ITrackCancel = New CancelTracker
            Dim pprogressDlg As IProgressDialog2 = (New ProgressDialogFactory).Create(pcancelTracker, 0)
            With pprogressDlg
                .Description = "Generating centroids..."
                .Title = m_caption
                .Animation = esriProgressAnimationTypes.esriProgressSpiral
                .CancelEnabled = True
            End With

            Dim pDrainAreaLayers As ApLayers
            Dim pDrainArea, pCentroid As ApLayer
            ' This tag must match the one registered in FindLayersR. Only the resolved layer
            ' name is passed on.
            pDrainArea = pApLayers.GetApLayerByTagName("DrainageArea")
            'where DrainArea is created in AHTools in ap code
            pDrainAreaLayers = pApLayers
            Try
                DrainageAreaCentroid(pDrainAreaLayers, pDrainArea.Name, ProgDebugLevel, pcancelTracker, Nothing, sError)
            Finally
                ' The dialog is hidden before any message box, so it cannot sit over the result.
                pprogressDlg.HideDialog()
            End Try
            pcancelTracker = Nothing
            If sError <> "" Then
                MsgBox(sError, , m_caption)
                Exit Sub
            ElseIf lErr <> 0 Then
                If lErr = 20000 Then Exit Sub
            End If

            'apply symbology
            pCentroid = pDrainAreaLayers.GetApLayerByTagName("Centroid")
            ' Symbology is applied only when sError is empty. The Centroid layer is looked up
            ' again by tag after the run.
            ApConfigAHT.ApplySymbology(apProgMgr, pCentroid)
            MsgBox(m_caption & " successfully completed.", , m_caption)
        Catch ex As Exception
            MsgBox(ex.Message, , m_caption)
        End Try
    End Sub

    'private function used to find necessary ap layers for this routine
    'this is different from ApConfig.FindApLayers
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim lReply As Integer
        FindLayersR = 0
        Dim cApLayer As ApLayer
        Dim cApField As ApField
        ' With addid 0 no user form is built and FindApLayers receives Nothing. The other
        ' branches and the message box after the lookup run only when addid is non-zero.
        Dim iUseCustForm As Integer = 0

        Try
            Dim apProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            'application and userform is determined by addid.  if userform is set to nothing for addid =0 
            'ProgForm is set to nothing here

            If cApLayers Is Nothing Then cApLayers = New ApLayers
            'FlowAccumulation    (not used in this subroutine)
            'Priority            (formerly AnalysisArea) (1 means analysed area, 0 means non analysed)
            'RealJunction (not used in this sub)        Junction point)
            'Basin (not used in this sub)               RealBasins
            'DrainageArea        (Drainage Areas)    

            lReply = 0
            cApLayer = cApLayers.Create("DrainageArea", True)
            With cApLayer.Fields
                ' HYDROID must already exist on the drainage areas, and it is requested as an
                ' integer field.
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeInteger)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'Centroid layer
            cApLayer = cApLayers.Create("Centroid", False, , ApLayer.ApLayerCreation.apCreateIgnoreExisting)
            ' Centroid is the output layer. Its HYDROID and DRAINID fields are created if
            ' absent, not required to exist beforehand.
            With cApLayer.Fields
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)

                cApField = .Create("DRAINID", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            Dim sTitle As String = m_caption
            Dim sHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sCaption As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim oUserForm As ApForm = Nothing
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

            ' FindApLayers takes these options by position. Reordering the arguments changes
            ' which setting each value feeds.
            lReply = ApConfig.FindApLayers(cApLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, sTitle, sHelpFile, sCaption, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, oUserForm, 1)

            If iUseCustForm > 0 Then
                Dim oForm As ApUserForm = CType(oUserForm, ApUserForm)
                sMsg = "The Text you enntered: " & oForm.txtCust.Text
                sMsg = sMsg & vbCrLf & "oUserForm.rbAM.Checked " & oForm.rbAM.Checked & vbCrLf & "oUserForm.rbPM.Checked " & oForm.rbPM.Checked
                MsgBox(sMsg)
                oForm.Close()
                oForm = Nothing
            End If

        Catch ex As Exception
            ' Any exception maps to 2. OnClick then shows sMsg instead of treating the result
            ' as a cancel.
            lReply = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        FindLayersR = lReply
    End Function

End Class
