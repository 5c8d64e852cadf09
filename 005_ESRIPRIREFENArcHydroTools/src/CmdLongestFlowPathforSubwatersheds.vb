' Provides an ArcMap command that collects the layers used to build longest flow paths for
' subwatersheds and then runs ArcHydroOp.LongestFlowPathforSubwatersheds under a cancellable
' progress dialog. The shared COM functions add the class to the ArcMap command category when the
' assembly is registered. OnCreate stores the application hook and enables the command only inside
' ArcMap. OnClick needs that hook and checks, in order, the framework, the configuration file, the
' saved document and the Spatial Analyst license. It then calls FindLayersR to fill an ApLayers
' collection and passes it to the operation, and return codes plus message strings from both calls
' decide which message the user sees.
Option Explicit On
Option Strict On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.ApHydro

<ComClass(CmdLongestFlowPathforSubwatersheds.ClassId, CmdLongestFlowPathforSubwatersheds.InterfaceId, CmdLongestFlowPathforSubwatersheds.EventsId)> _
<ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdLongestFlowPathforSubwatersheds")> _
Public Class CmdLongestFlowPathforSubwatersheds
    Inherits BaseCommand

    ''' <summary>
    ''' These GUIDs feed the ComClass attribute and give the command its COM identity, so each
    ''' command class needs its own set and they must stay fixed for registration to find the same
    ''' class again.
    ''' </summary>
    Public Const ClassId As String = "60c06159-e9da-437c-bf35-f7689484dee2"
    Public Const InterfaceId As String = "6ff3f1a6-374e-42bb-953f-8ad44215350b"
    Public Const EventsId As String = "eaa75898-374b-4e92-8051-180761b0e2d8"

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration of the assembly, so the command category entry is written at
    ''' the same time the class is registered.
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
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string are literal braces, so the key ends in the class
        ' GUID wrapped in one pair of braces, the usual CLSID key form.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region
    ''' <summary>
    ''' Set in OnCreate and read by OnClick for the framework and saved-document checks; it stays
    ''' Nothing when OnCreate gets a null hook.
    ''' </summary>
    Private m_application As IApplication
    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Longest Flow Path for Subwatersheds"
            m_message = m_caption
            m_toolTip = m_caption
            ' m_name takes the runtime type name, so it always matches the class name without a
            ' separate literal.
            m_name = Me.GetType().Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The cast to IApplication happens before the ArcMap test, so the command is enabled only when
    ''' the hook is both an IApplication and an IMxApplication.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not (hook Is Nothing) Then
            'Disable if it is not ArcMap
            m_application = CType(hook, IApplication)
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
        End If

    End Sub

    Public Overrides Sub OnClick()
        Dim sMsg As String
        Dim tApLayers As ApLayers
        Try
            ' Each of these checks returns with no further work when it fails, so nothing later
            ' runs without a loaded framework.
            If Not ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType().ToString) Then
                Return
            End If
            ' initConfig runs only when XMLLoaded reports the file is not yet loaded, so later
            ' clicks reuse the configuration already in memory.
            If Not (ApConfig.XMLLoaded("ArcHydroTools.xml")) Then
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            End If
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then
                Return
            End If
            ' The debug level is treated as bit flags; for example, level 3 gives 3 And 2 = 2 and
            ' logs, while level 1 gives 0 and skips logging.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & CType(ApConfig.XMLLoaded("ArcHydroTools.xml"), String), False, -1L, True, "", Nothing)
            End If
            ' sMsg starts as Nothing, and VB compares a Nothing string as equal to "", so it reads
            ' as empty unless the license check fills it. Because a filled sMsg returns here, sMsg
            ' is empty when it is passed to the operation below.
            Call RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Return
            End If
            Dim sLayerMsg As String = ""
            ' FindLayersR returns 0 to go on, 1 to stop with no message, and any other code to
            ' show the layer message it filled in.
            Select Case FindLayersR(tApLayers, sLayerMsg)
                Case 0
                    Dim iRC As Integer
                    'show a progress dialog 
                    Dim pCancelTracker As ITrackCancel = New CancelTrackerClass()
                    Dim pProgDlgFact As IProgressDialogFactory = New ProgressDialogFactoryClass
                    Dim pProgDlg As IProgressDialog2 = CType(pProgDlgFact.Create(pCancelTracker, 0), IProgressDialog2)
                    With pProgDlg
                        .Description = "Generating longest flow path for subwatersheds..."
                        .Title = m_caption
                        .Animation = esriProgressAnimationTypes.esriProgressSpiral
                        .CancelEnabled = True
                    End With

                    Try
                        ' The operation reads its inputs and output from tApLayers and reports
                        ' through its return code and sMsg. The Finally block hides the dialog
                        ' even if the call throws; the exception then reaches the outer Catch.
                        iRC = ArcHydroOp.LongestFlowPathforSubwatersheds(tApLayers, ApConfigBasic.ProgDebugLevel, pCancelTracker, Nothing, sMsg)
                    Finally
                        pProgDlg.HideDialog()
                    End Try
                    pCancelTracker = Nothing


                    ' Any message from the operation is shown in place of the success message,
                    ' whatever iRC is.
                    If sMsg <> "" Then
                        MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                        Exit Select
                    End If
                    ' Code 20000 jumps to the CancelbyUser label and skips the refresh and success
                    ' message. Case 0 does nothing, so it continues to the refresh, and so does
                    ' any other code that comes with an empty sMsg.
                    Select Case iRC
                        Case 0
                        Case 20000
                            GoTo CancelbyUser
                    End Select

                    ' The map is redrawn so that the new longest flow path features show up.
                    Call ApConfigWork.apProgMgr.pMxDoc.ActiveView.Refresh()
                    MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
                    Exit Select
                Case 1
' Jump target for a cancelled operation; it shares the silent exit used when FindLayersR returns
' 1.
CancelbyUser:
                    Exit Select
                Case Else
                    Call ApConfigG.ShowMessage(sLayerMsg, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1L)
            End Select
        Catch ex As Exception
            ' Any exception not handled above, including one from the operation after the dialog
            ' is hidden, is shown to the user as its message text.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try


    End Sub
    ''' <summary>
    ''' Builds the layer specification: one entry per input or output, each with the fields it
    ''' needs, stored by tag name. It then asks ApConfig.FindApLayers to resolve the specification,
    ''' and that return code becomes this function's result. sMsg returns whatever text FindApLayers
    ''' or the Catch block sets.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim iRC As Integer = hydRC_Success
        Dim tApLayer As ApLayer
        Dim tApField As ApField
        Dim iUseForm As Integer = 0
        Try
            Dim pApp As ApplicationRef = ApConfigWork.apProgMgr
            ' OnClick passes an uninitialised collection, so a new one is created here; a caller's
            ' existing collection would be added to instead.
            If (cApLayers Is Nothing) Then
                cApLayers = New ApLayers
            End If

            ' For each input, the HydroID field uses hydNo and integer type, so the field is
            ' declared as an integer but not required.
            tApLayer = cApLayers.Create(ApConstants.C_ListPathAdjCatName)
            With tApLayer.Fields
                tApField = .Create(ApConstants.C_snHydroID, ApField.ApFieldMustExist.hydNo, esriFieldType.esriFieldTypeInteger)
                .Add(tApField, tApField.TagName)
            End With
            cApLayers.Add(tApLayer, tApLayer.TagName)

            tApLayer = cApLayers.Create(ApConstants.C_ListPathPtName)
            With tApLayer.Fields
                tApField = .Create(ApConstants.C_snHydroID, ApField.ApFieldMustExist.hydNo, esriFieldType.esriFieldTypeInteger)
                .Add(tApField, tApField.TagName)
            End With
            cApLayers.Add(tApLayer, tApLayer.TagName)

            tApLayer = cApLayers.Create(ApConstants.C_ListCatName)
            With tApLayer.Fields
                tApField = .Create(ApConstants.C_snHydroID, ApField.ApFieldMustExist.hydNo, esriFieldType.esriFieldTypeInteger)
                .Add(tApField, tApField.TagName)
            End With
            cApLayers.Add(tApLayer, tApLayer.TagName)

            ' This entry declares two optional integer fields, DrainID and LengthDown, in contrast
            ' to the single HydroID field of the entries above.
            tApLayer = cApLayers.Create(ApConstants.C_LFP4CATName)
            With tApLayer.Fields
                tApField = .Create(ApConstants.C_snDRAINID, ApField.ApFieldMustExist.hydNo, esriFieldType.esriFieldTypeInteger)
                .Add(tApField, tApField.TagName)
                tApField = .Create(ApConstants.C_snLENGTHDOWN, ApField.ApFieldMustExist.hydNo, esriFieldType.esriFieldTypeInteger)
                .Add(tApField, tApField.TagName)
            End With
            cApLayers.Add(tApLayer, tApLayer.TagName)

            ' The flow direction entry is added with no field list.
            tApLayer = cApLayers.Create(ApConstants.C_ListFlowDirection)
            cApLayers.Add(tApLayer, tApLayer.TagName)

            ' This is the only entry created with hydCreate, making it the output layer; HydroID
            ' and DrainID use hydYes, so both must exist on it.
            tApLayer = cApLayers.Create(ApConstants.C_LongestFlowPathName, , ApLayer.ApLayerType.hydUnSpecified, ApLayer.ApLayerCreation.hydCreate)
            With tApLayer.Fields
                tApField = .Create(ApConstants.C_snHydroID, ApField.ApFieldMustExist.hydYes)
                .Add(tApField, tApField.TagName)
                tApField = .Create(ApConstants.C_snDRAINID, ApField.ApFieldMustExist.hydYes)
                .Add(tApField, tApField.TagName)
            End With
            cApLayers.Add(tApLayer, tApLayer.TagName)


            ' These values go to FindApLayers by position, so their order has to follow its
            ' parameter list whatever the local names are.
            Dim cTitle As String = m_caption
            Dim cHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim cHelpTopic As String = m_caption
            Dim iVerify As Integer = ApConstants.hydWorkspace_Work
            Dim nCols As Integer = ApConstants.hydLayer_Ask
            Dim iGap As Integer = ApConstants.hydMustExist_Yes
            Dim iMinInputWidth As Integer = ApConstants.hydFindLayers_Yes
            Dim iMinLabelWidth As Integer = ApConstants.hydCheckFields_Yes
            Dim dChar2Width As Double = 0.8
            Dim iDefaultTemplate As Integer = ApConstants.hydAddNewLayers_Yes
            Dim oCustomForm As ApForm = Nothing


            ' With iUseForm at 0, no custom form is passed and iDefaultTemplate keeps
            ' hydAddNewLayers_Yes.
            If iUseForm = 0 Then
                oCustomForm = Nothing
            Else
                oCustomForm = New ApUserForm()
                If iUseForm = ApConstants.hydRC_Success Then
                    iDefaultTemplate = ApConstants.hydAddNewLayers_Yes
                Else
                    iDefaultTemplate = ApConstants.hydAddNewLayers_No
                End If
            End If
            ' The configuration node name comes from ApConfigAHT.strConfig, and sMsg is passed by
            ' reference so FindApLayers can return its text to OnClick.
            iRC = ApConfig.FindApLayers(cApLayers, ConfigNodeName(ApConfigAHT.strConfig), sMsg,
                                    cTitle, cHelpFile, cHelpTopic, iVerify, iUseForm, nCols,
                                    iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iDefaultTemplate, oCustomForm, 1)

            ' Runs only for a positive iUseForm. It shows the custom form's entries and then
            ' closes the form.
            If iUseForm > 0 Then
                Dim oUserForm As ApUserForm = CType(oCustomForm, ApUserForm)
                sMsg = "The Text you enntered: " & oUserForm.txtCust.Text
                sMsg = sMsg & vbCrLf & "oUserForm.rbAM.Checked " & oUserForm.rbAM.Checked & vbCrLf & "oUserForm.rbPM.Checked " & oUserForm.rbPM.Checked
                MsgBox(sMsg)
                oUserForm.Close()
                oUserForm = Nothing
            End If
        Catch ex As Exception
            ' An exception becomes the failure code with a prefixed message, and OnClick handles
            ' it through its return-code select.
            iRC = hydRC_Failure
            sMsg = "FindLayers,-192 " & ex.Message
        Finally

        End Try
        Return iRC
    End Function


End Class
