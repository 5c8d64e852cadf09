' An ArcMap command builds longest flow paths for ordinary catchments when clicked. OnClick loads
' the framework and XML configuration, requires a saved document and a Spatial Analyst license,
' and then has FindLayersR declare and resolve the input and target layers. The resolved ApLayers,
' the debug level and a cancel tracker shared with a progress dialog are passed to
' ArcHydroOp.LongestFlowPathforCatchments. OnCreate records the hook used by OnClick and enables
' the command only in ArcMap. The COM registration functions add the class to the ArcMap command
' category.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.ApHydro.RasterHelper
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork

''' <summary>
''' Summary description for CmdLongestFlowPathforCatchments.
''' </summary>
<ComClass(CmdLongestFlowPathforCatchments.ClassId, CmdLongestFlowPathforCatchments.InterfaceId, CmdLongestFlowPathforCatchments.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdLongestFlowPathforCatchments")> _
Public Class CmdLongestFlowPathforCatchments
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs make up the COM identity recorded at registration; altering them registers a
    ''' separate command.
    ''' </summary>
    Public Const ClassId As String = "fe60bac4-0a7d-48fe-bc18-c797888ba8fd"
    Public Const InterfaceId As String = "172cc637-c626-4e2b-b821-fa922fbc5466"
    Public Const EventsId As String = "4702a893-c9a8-4ef2-91e7-d134486a79cc"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' The escaped braces yield a key such as HKEY_CLASSES_ROOT\CLSID\{guid}, which
    ''' MxCommands.Register files under ArcMap commands.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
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
    ''' This field is set in OnCreate and read in OnClick for the framework load and the
    ''' saved-document check.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        MyBase.New()

        Try
            'base class members
            m_category = "Arc Hydro Tools" 'localizable text 
            m_caption = "Longest Flow Path for Catchments"   'localizable text
            m_message = m_caption  'localizable text
            m_toolTip = m_caption 'localizable text
            m_name = MyBase.GetType().Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then
            Exit Sub
        End If

        m_application = hook

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then m_enabled = True Else m_enabled = False

    End Sub

    ''' <summary>
    ''' Each precondition exits early in this order: framework, configuration, saved document,
    ''' license, layer resolution. Only then does the operation run.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim msg As String
        Dim ch As ApLayers
        Try

            If Not ApFrameworkLoaded(m_application, False, Me.GetType().ToString()) Then Exit Sub 'do not check license just load framework
            'init basic setting, loading basic xmlfile first time.
            If Not XMLLoaded("ArcHydroTools.xml") Then
                ' The configuration is loaded only if XMLLoaded reports that it has not been
                ' loaded yet, so later clicks reuse it.
                initConfig("ArcHydroTools.xml", True, "Ap", ProgDebugLevel, "")
            End If

            If Not (apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False)) Then Exit Sub

            ' Logging here depends on bit value 2 of ProgDebugLevel. For example, 2 or 6 enable
            ' it, and 4 does not.
            If (ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
            End If


            'Check for Spatial Analyst Liscense
            CheckSpatialAnalystLicense(msg)
            ' A non-empty message from the license check stops the command before any layers are
            ' requested.
            If (msg <> "") Then
                MsgBox(msg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If


            'Define Layer and Attribute Needs for Operation()

            Dim msgFindLayers As String = ""
            Dim iRetFL As Integer = FindLayersR(ch, msgFindLayers)
            ' A result of 1 was already reported by FindApLayers and 0 continues; anything else,
            ' such as 2 from FindLayersR's exception handler, displays msgFindLayers.
            Select Case iRetFL
                Case 1 'find layers unsuccessful, either canceled or datalayers not found
                    Exit Sub 'already reported in FindApLayers
                Case 0 'Return code 0 from FindLayers means continue 
                    Dim iRet As Integer
                    Dim pTrackCancel As ITrackCancel
                    ' One tracker is given to both the dialog and the operation, which lets the
                    ' dialog's Cancel button reach the running operation.
                    pTrackCancel = New CancelTracker
                    Dim pProgressDialog As IProgressDialog2
                    With New ProgressDialogFactory
                        pProgressDialog = .Create(pTrackCancel, 0)
                        pProgressDialog.Description = "Generating longest flow path for catchments..."
                        pProgressDialog.Title = m_caption
                        pProgressDialog.Animation = esriProgressAnimationTypes.esriProgressSpiral
                        pProgressDialog.CancelEnabled = True

                    End With
                    Try
                        iRet = ArcHydroOp.LongestFlowPathforCatchments(ch, ProgDebugLevel, pTrackCancel, Nothing, msg)
                    Finally
                        ' The Finally block hides the progress dialog even when the operation
                        ' raises an exception, which then goes to the outer handler.
                        pProgressDialog.HideDialog()
                    End Try
                    pTrackCancel = Nothing

                    ' Any message from the operation is shown and ends the command, whatever the
                    ' return code.
                    If msg <> "" Then
                        MsgBox(msg, MsgBoxStyle.OkOnly, m_caption)
                        Exit Sub
                    End If
                    ' A return of 20000 means the user cancelled, so nothing is reported.
                    If (iRet <> 0) AndAlso iRet = 20000 Then
                        'user pressed cancel, no need to report to user.
                        Exit Sub
                    End If

                    ' The active view is redrawn so the newly written flow paths appear.
                    apProgMgr.pMxDoc.ActiveView.Refresh()
                    MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
                Case Else 'should not get here
                    ApConfigG.ShowMessage(msgFindLayers, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
            End Select

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try

    End Sub

    ''' <summary>
    ''' The function declares three layers with their field rules and asks FindApLayers to resolve
    ''' them. It creates cApLayers if the caller passed Nothing, and returns it through the ByRef
    ''' parameter. It returns FindApLayers' code, or 2 with a "FindLayers,-192" message when an
    ''' exception occurs.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim lTicksStart As Long
        Dim iRet As Integer
        lTicksStart = DateTime.Now.Ticks
        iRet = 0 'initial value
        Dim pApLay As ApLayer
        Dim pApFlds As ApFields
        Dim pApFld As ApField
        Dim iUseCustForm As Integer
        Dim pForm As ApForm
        iUseCustForm = 0
        Try
            Dim cApp = apProgMgr
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            ' The catchment input must already have an integer HYDROID field.
            pApLay = cApLayers.Create("Catchment", True)
            'specify field for AttributeNeeds()
            pApFlds = pApLay.Fields
            pApFld = pApFlds.Create("HYDROID", ApField.ApFieldMustExist.apFldMustExist, esriFieldType.esriFieldTypeInteger)
            pApFlds.Add(pApFld, pApFld.TagName)
            cApLayers.Add(pApLay, pApLay.TagName)

            ' The flow direction grid carries no field requirements.
            pApLay = cApLayers.Create("FlowDirGrid", True)
            cApLayers.Add(pApLay, pApLay.TagName)

            ' The False flag and the target type make LongestFlowPathCat the output layer.
            ' HYDROID, DRAINID and LENGTHDOWN are declared with apFldNotDefined, so they need not
            ' exist beforehand.
            pApLay = cApLayers.Create("LongestFlowPathCat", False, ApLayer.ApLayerType.apFCLayerTargrt, 3)
            pApFlds = pApLay.Fields
            pApFld = pApFlds.Create("HYDROID", ApField.ApFieldMustExist.apFldNotDefined)
            pApFlds.Add(pApFld, pApFld.TagName)
            pApFld = pApFlds.Create("DRAINID", ApField.ApFieldMustExist.apFldNotDefined)
            pApFlds.Add(pApFld, pApFld.TagName)
            pApFld = pApFlds.Create("LENGTHDOWN", ApField.ApFieldMustExist.apFldNotDefined)
            pApFlds.Add(pApFld, pApFld.TagName)
            cApLayers.Add(pApLay, pApLay.TagName)

            Dim sHelpFile As String
            Dim sCaption As String
            Dim sMatch As String
            Dim iVerify As Integer
            Dim nCols As Integer
            Dim iGap As Integer
            Dim iMinInputWidth As Integer
            Dim iMinLabelWidth As Integer
            Dim dChar2Width As Double

            Dim iUseDescName As Integer
            ' These values set the layer-selection form's title, help file, log context and
            ' layout: one column, gap 5, and minimum input and label widths of 100 and 60.
            sCaption = m_caption 'the name displayed on TitleBar of ApForm
            sHelpFile = ApConfig.getExePath & ApConfigAHT.helpFileName
            sMatch = m_caption 'print in log to provide context
            iVerify = 1
            nCols = 1
            iGap = 5
            iMinInputWidth = 100
            iMinLabelWidth = 60
            dChar2Width = 0.8
            iUseDescName = 1

            ' Because iUseCustForm is set to 0, pForm is Nothing when FindApLayers is called.
            Select Case iUseCustForm
                Case 0
                    pForm = Nothing
                Case Else
                    pForm = New ApUserForm
                    If iUseCustForm = 1 Then
                        iUseDescName = 1
                    Else
                        iUseDescName = 0
                    End If
            End Select

            iRet = FindApLayers(cApLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), _
           sMsg, sCaption, sHelpFile, sMatch, iVerify, iUseCustForm, _
           nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, _
           iUseDescName, pForm, 1)

            ' Only after a custom form was used does this block report the form's values and close
            ' it.
            If iUseCustForm > 0 Then
                Dim oUserForm As ApUserForm
                oUserForm = pForm

                sMsg = "The Text you enntered: " & oUserForm.txtCust.Text
                sMsg = sMsg & vbCrLf & "oUserForm.rbAM.Checked " & oUserForm.rbAM.Checked.ToString & vbCrLf & _
                    "oUserForm.rbPM.Checked " & oUserForm.rbPM.Checked.ToString

                MsgBox(sMsg)
                oUserForm.Close()
                oUserForm = Nothing
            End If
        Catch ex As Exception
            ' Code 2 makes OnClick show this message through its Case Else branch.
            iRet = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        FindLayersR = iRet

    End Function

End Class
