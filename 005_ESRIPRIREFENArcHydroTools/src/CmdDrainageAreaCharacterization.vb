' An ArcMap command that characterizes drainage areas against a DEM. It gathers layers and slice
' settings from a form, then runs ArcHydroOp.DrainageAreaCharacterization under a cancellable
' progress dialog. OnCreate keeps the hook and enables the command only in ArcMap. OnClick checks,
' in order, that the framework is loaded, the configuration is loaded, the document is saved and a
' Spatial Analyst license is available. It then calls FindLayersR, which declares the required
' layers and fields, shows the form and passes back extrusion, slice count or increment, and the
' overwrite flag. The outcome code from FindLayersR decides whether OnClick stops quietly, reports
' an error or runs the operation.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports System
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

<Guid("ea5cdb69-ba6a-45f6-8fe2-4b00f17ce545"), _
 ClassInterface(ClassInterfaceType.None), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdDrainageAreaCharacterization")> _
Public Class CmdDrainageAreaCharacterization
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM registration calls this so the command's class is added to the ArcMap commands category;
    ''' UnregisterFunction removes it again.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)

        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)

        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces escape the format string, giving HKEY_CLASSES_ROOT\CLSID\{guid} for
        ' MxCommands.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)

        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)

        MxCommands.Unregister(regKey)
    End Sub

#End Region
    ''' <summary>
    ''' ClassId must stay equal to the Guid attribute on the class.
    ''' </summary>
    Public Const ClassId As String = "ea5cdb69-ba6a-45f6-8fe2-4b00f17ce545"
    Public Const InterfaceId As String = "79adfdc8-e522-4d3d-9e5a-6ea6cf9f8217"
    Public Const EventsId As String = "bb8213ca-98fd-40f2-a10d-d8f139d21784"

    Private m_application As IApplication
    ''' <summary>
    ''' Assigned in OnClick only after every validation step has passed, just before the
    ''' characterization starts.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    Public Sub New()
        MyBase.New()
        Try
            MyBase.m_category = "Arc Hydro Tools" 'localizable text
            MyBase.m_caption = "Drainage Area Characterization" 'localizable text
            ' Message and tooltip use the full type name, while the caption holds readable text
            ' that later titles the dialogs.
            MyBase.m_message = Me.GetType.ToString 'localizable text
            MyBase.m_toolTip = Me.GetType.ToString  'localizable text
            MyBase.m_name = Me.GetType.Name   'unique id, non-localizable (e.g. "BasinChangeManager_SomeNiceCommand")

        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the terrain morphology command, no configuration is loaded here; OnClick does that on
    ''' demand.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim sMsgBox As String
        Try
            ' When the framework check fails the command ends here with no message of its own;
            ' otherwise the configuration is loaded with the "Ap" prefix and the current debug
            ' level.
            If ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                End If
                'ok check the document is saved?
                If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then Exit Sub
            Else
                Exit Sub
            End If
            'reached here then the XMLFILE is loaded
            If (ApConfigBasic.ProgDebugLevel And uProgDebugLevels.WriteLog) = uProgDebugLevels.WriteLog Then
                Call ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
            End If
            ' The license check reports problems only through sMsgBox; any non-empty text ends the
            ' command before the form is shown.
            RasterHelper.CheckSpatialAnalystLicense(sMsgBox)
            If sMsgBox <> "" Then
                MsgBox(sMsgBox, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            Dim sMsg As String = ""
            Dim iRet As Integer
            Dim cApLayers As ApLayers
            Dim sliceCount As Double
            Dim sliceIncrement As Double
            Dim extrusion As Double
            Dim bOverwrite As Boolean
            ' FindLayersR fills the layers, slice settings and overwrite flag through its ByRef
            ' arguments.
            iRet = FindLayersR(cApLayers, sliceCount, sliceIncrement, extrusion, bOverwrite, sMsg)
            If iRet = 1 Then
                '0-continue, 1-cancel, 2 err, messagebox already shown and so no need to show msgbox
                Exit Sub
            ElseIf iRet <> 0 Then
                ' Any code other than 0 or 1, such as the 2 that FindLayersR sets on an exception,
                ' shows sMsg.
                ApConfigG.ShowMessage(sMsg, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1L)
                Exit Sub
            End If
            '
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            '
            ApConfigWork.apProgMgr.SetMsg("Characterizing drainage areas...")

            ' One tracker serves both the progress dialog and the operation, so the dialog's
            ' Cancel button can reach the running characterization through apt.
            Dim apt As ITrackCancel = New CancelTracker
            Dim pProgDlgFact As IProgressDialogFactory = New ProgressDialogFactory
            ' Create binds the dialog to apt, and CancelEnabled lets the user use it.
            Dim pProgDlg As IProgressDialog2 = pProgDlgFact.Create(apt, 0)
            pProgDlg.Description = "Characterizing drainage areas..."
            pProgDlg.Title = m_caption
            pProgDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgDlg.CancelEnabled = True
            '-ok now call DrainageAreaCharacterization
            Dim gpMsgs As IGPMessages = Nothing
            Dim sRet As String
            ' The Finally block hides the dialog even if the operation throws; the outer Catch
            ' then shows the exception message.
            Try
                sRet = ArcHydroOp.DrainageAreaCharacterization(cApLayers, ApConfigBasic.ProgDebugLevel, apt, gpMsgs, sMsgBox, sliceCount, sliceIncrement, extrusion, bOverwrite)
            Finally
                pProgDlg.HideDialog()
            End Try
            '-
            If True Then
                apt = Nothing
            End If
            ' sMsgBox is handed to the operation as well, and any text it puts there is shown
            ' instead of the returned sRet.
            If sMsgBox <> "" Then
                MsgBox(sMsgBox, vbOKOnly, m_caption)
            Else
                MsgBox(sRet, vbOKOnly, m_caption)
            End If
            '
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 0 to continue, 1 when the user cancels the form, or 2 on an exception, with sMsg
    ''' set. Before showing the form it declares the layers to find: the DrainageArea polygon layer,
    ''' the DEM, an optional ExclusionArea, and the DrainEAV table.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sliceCount As Double, ByRef sliceIncrement As Double, ByRef extrusion As Double, ByRef overwrite As Boolean, ByRef sMsg As String) As Integer
        'returns 0, 1, 2 ok, cancel and error,0-continue, 1-cancel, 2 err, messagebox already shown and so no need to show msgbox
        'pass back cApLayers with needed layers
        'pass back show field indices to sort layers with
        '
        Dim iRet As Integer
        Dim cApLayer As ApLayer
        Dim cApField As ApField
        Dim iUseCustForm As Integer = 1
        Dim cFD As FormDrainageAreaCharacterization
        Dim sTmp As String
        '
        Try
            Dim pProgressDialog As IProgressDialog = ApConfigWork.apProgMgr
            '
            'set the specified layers to find
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers()
            End If
            '
            'ok set the layers we need to get
            'this is the Drainage Area Polygon
            cApLayer = cApLayers.Create("DrainageArea", True)
            With cApLayer.Fields
                '
                'the FieldNames basically map the output field subfield->parentfield
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistAfterStandard)
                .Add(cApField, cApField.TagName)
                cApField = .Create("MINELEV", ApField.ApFieldMustExist.ApFieldMustExistPossible)
                .Add(cApField, cApField.TagName)
                cApField = .Create("MAXELEV", ApField.ApFieldMustExist.ApFieldMustExistPossible)
                .Add(cApField, cApField.TagName)
                cApField = .Create("ISPITTED", ApField.ApFieldMustExist.ApFieldMustExistPossible)
                .Add(cApField, cApField.TagName)
                cApField = .Create("ISDONE", ApField.ApFieldMustExist.ApFieldMustExistPossible)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)
            'this is the DEM to be characterized
            cApLayer = cApLayers.Create("DEM", True)
            cApLayers.Add(cApLayer, cApLayer.TagName)
            'this is the exclusion area
            cApLayer = cApLayers.Create("ExclusionArea", True)
            ' AllowNull lets the user leave the exclusion area unset.
            cApLayer.AllowNull = True
            cApLayers.Add(cApLayer, cApLayer.TagName)
            'here is the EAV Drainage Area Fields
            'depends on the maximum number of slices, so we do not specify DrainEAV's fields
            cApLayer = cApLayers.Create("DrainEAV", False, , ApLayer.ApLayerCreation.ApLayerCreateMustExist)
            With cApLayer.Fields
                'the FieldNames basically map the output field subfield->parentfield
                cApField = .Create("FEATUREID", ApField.ApFieldMustExist.ApFieldMustExistPossible)
                .Add(cApField, cApField.TagName)
                cApField = .Create("BOTTOMELEV", ApField.ApFieldMustExist.ApFieldMustExistPossible)
                .Add(cApField, cApField.TagName)
                cApField = .Create("TOPELEV", ApField.ApFieldMustExist.ApFieldMustExistPossible)
                .Add(cApField, cApField.TagName)
                cApField = .Create("SLCELEV", ApField.ApFieldMustExist.ApFieldMustExistPossible)
                .Add(cApField, cApField.TagName)
                cApField = .Create("CUMAREA", ApField.ApFieldMustExist.ApFieldMustExistPossible)
                .Add(cApField, cApField.TagName)
                cApField = .Create("CUMVOLUME", ApField.ApFieldMustExist.ApFieldMustExistPossible)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)
            '
            Dim sFunctionName As String = m_caption
            ' The help path is the executable's folder followed by the configured help file name.
            Dim sXMLFile As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sTitle As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            '
            'the DockableWindow
            Dim cForm As FormDrainageAreaCharacterization = Nothing
            ' iUseCustForm is always 1 here, so a docked form is always created.
            Select Case iUseCustForm
                Case 0
                    cForm = Nothing
                Case Else
                    ' With iUseCustForm at 1, a new form is created and iUseDescName stays 1, so
                    ' the form is used for layer selection.
                    cForm = New FormDrainageAreaCharacterization
                    If (iUseCustForm = 1) Then
                        iUseDescName = 1
                    Else
                        iUseDescName = 0
                    End If
            End Select
            ' FindApLayers shows the form and resolves the declared layers into cApLayers; its
            ' return code stands only when the form was not cancelled.
            iRet = ApConfig.FindApLayers(cApLayers, sXMLFile, sMsg, sTitle, sHelpFile, sFunctionName, iVerify, iUseCustForm, nCols, 5, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, cForm, 1)
            ' The cancel flag on the form overrides whatever FindApLayers returned and forces code
            ' 1.
            If cForm.bCancelled Then
                iRet = 1
            Else
                'here set other params defaults
                cFD = cForm
                sliceCount = 0
                sliceCount = 0
                extrusion = 0
                '-
                sTmp = cFD.txtExtrusion.Text
                ' Non-numeric text leaves the value at 0 instead of raising an error.
                If IsNumeric(sTmp) Then extrusion = CDbl(sTmp)

                ' The radio buttons make the modes exclusive. For example, with slice count chosen
                ' and the text 10, sliceCount becomes 10 and sliceIncrement keeps the caller's
                ' value, 0 from OnClick.
                If cFD.radSliceCount.Checked Then
                    sTmp = cFD.txtSliceCount.Text
                    If IsNumeric(sTmp) Then sliceCount = CDbl(sTmp)
                Else
                    sTmp = cFD.txtSliceIncrement.Text
                    If IsNumeric(sTmp) Then sliceIncrement = CDbl(sTmp)
                End If
                '-
                overwrite = cFD.chkOverwrite.Checked
            End If
        Catch ex As Exception
            ' Any exception becomes code 2, and the prefixed message is shown by OnClick.
            iRet = 2
            sMsg = "FindLayers,-192 " & ex.Message
        Finally
            ' The local reference to the form is released whether or not an error occurred.
            cFD = Nothing
        End Try
        Return iRet
    End Function
End Class
