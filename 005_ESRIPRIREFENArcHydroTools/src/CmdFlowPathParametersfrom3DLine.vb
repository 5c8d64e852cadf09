' An ArcMap command that computes flow path parameters from a 3D line layer. OnCreate keeps the
' application hook and enables the command only inside ArcMap. On a click, FindLayersR describes
' the expected layers and fields and asks ApConfig.FindApLayers to match them against the map. The
' matched layer set then goes to ArcHydroOp.ComputeFlowPathParametersfrom3DLine, under a
' cancellable progress dialog. The ArcHydroTools.xml configuration must be loaded before any
' ApConfig call, so both OnCreate and OnClick load it if it is missing.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework

''' <summary>
''' ComClass takes the three GUID constants below and ProgId names the class, so ArcMap can create
''' the command through COM by either identity.
''' </summary>
<ComClass(CmdFlowPathParametersfrom3DLine.ClassId, CmdFlowPathParametersfrom3DLine.InterfaceId, CmdFlowPathParametersfrom3DLine.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdFlowPathParametersfrom3DLine")> _
Public Class CmdFlowPathParametersfrom3DLine
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "ec0e05ff-c369-4ce8-8005-0623973a9969"
    Public Const InterfaceId As String = "21bd7daa-944c-4b45-9c9f-91ad71503e04"
    Public Const EventsId As String = "469b9c1f-73d0-41c3-90c7-8bd17993a627"
#End Region


    ''' <summary>
    ''' Set only in OnCreate. If OnClick ran without a prior non-null hook, m_application.StatusBar
    ''' in FindLayersR would throw; that is caught there as found = 2 and reported.
    ''' </summary>
    Private m_application As IApplication

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Run by COM registration of the assembly; it only delegates, so the category entry is written
    ''' together with the class registration.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces in String.Format, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{ec0e05ff-c369-4ce8-8005-0623973a9969} for this class.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' MxCommands from the ADF CATIDs library files the CLSID under the ArcMap commands
        ' component category, which puts the command in the Customize dialog.
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' These BaseCommand fields supply the category, caption, status-bar message and tooltip shown
    ''' by ArcMap. m_name comes from the runtime type name, so it tracks the class name.
    ''' </summary>
    Public Sub New()
        Try
            MyBase.m_category = "Arc Hydro Tools" 'localizable text 
            MyBase.m_caption = "Flow Path Parameters from 3D Line"  'localizable text 
            MyBase.m_message = "Determine flow path Parameters from 3D line" 'localizable text 
            MyBase.m_toolTip = "Determine flow path Parameters from 3D line" 'localizable text
            MyBase.m_name = MyBase.GetType.Name  'unique id, non-localizable 
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The hook is the host application. It is kept for later calls to ApConfig.init,
            ' FindLayersR and the progress bar lookup.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
            If MyBase.m_enabled = True Then
                ' The configuration is loaded only once per session. Because OnClick repeats this
                ' check, the command works whichever method first finds it unloaded.
                If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                    'load configuration from xml file
                    Call ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        ' Declared outside the Try so the Catch block can still hide a dialog that was already
        ' shown when an exception occurred.
        Dim pProgDialog As ESRI.ArcGIS.Framework.IProgressDialog2 = Nothing
        Try
            'load configuration from xml file
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                Call ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            'Add for debug output
            If (ApConfigBasic.ProgDebugLevel And DebugStatus.General) = DebugStatus.General Then
                Call ApConfig.Write2Log(Me.GetType.ToString + " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
            End If

            'end for debug

            Dim sMsg As String = ""
            Dim sErrMsg As String
            sMsg = Me.GetType.Name & ".Click() is to be implemented."

            'find open layers
            Dim cApLayers As ApLayers = New ApLayers
            ' FindLayersR fills cApLayers with the matched layers and may set sMsg. Its return
            ' value decides whether the computation runs at all.
            Dim found As Integer = FindLayersR(cApLayers, sMsg)

            If found <> 0 Then
                ' A result of 1 ends the click with no message. Any other nonzero result,
                ' including 2 from an exception in FindLayersR, shows sMsg.
                If found = 1 Then Exit Sub
                ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, Nothing, False, -1L)
                Exit Sub
            End If

            Dim pMouseCursor As IMouseCursor
            pMouseCursor = New MouseCursorClass
            pMouseCursor.SetCursor(2)
            ApConfigWork.apProgMgr.SetMsg("Computing Flow Path Parameters from 3D Line...")
            Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = New ESRI.ArcGIS.Display.CancelTrackerClass
            ' The dialog is built around the same tracker that is later passed to the computation.
            ' With CancelEnabled set, the dialog's cancel button and the computation share that
            ' one tracker.
            pProgDialog = New ESRI.ArcGIS.Framework.ProgressDialogFactoryClass().Create(pTrackCancel, 0)
            With pProgDialog
                .Description = "Computing flow path parameters from 3D line..."
                .Title = m_caption
                .Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral
                .CancelEnabled = True
            End With

            For Each lyr As ApLayer In cApLayers.Values
                ' Only layers whose type is Geodatabase are checked here. In FindLayersR that is
                ' the Slp1085Point layer, which is created with that type explicitly.
                If lyr.LayerType = ApLayer.ApLayerType.Geodatabase Then
                    ApConfigWork.pApUtilsGen.AllFieldsOk(ApConfigWork.pApp, lyr, lyr.Fields, Nothing, "")
                End If
            Next


            ' Failures come back in sErrMsg rather than as exceptions; an empty string after this
            ' call is treated as success.
            ArcHydroOp.ComputeFlowPathParametersfrom3DLine(cApLayers, ApConfigBasic.ProgDebugLevel, pTrackCancel, Nothing, sErrMsg)

            ' The dialog is hidden before either message box so the box is not covered by the
            ' spinning progress window.
            pProgDialog.HideDialog()

            pTrackCancel = Nothing
            pProgDialog = Nothing
            If sErrMsg <> "" Then
                MsgBox(sErrMsg, MsgBoxStyle.OkOnly, m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
            End If
        Catch ex As Exception
            ' Only hides the dialog if it had been created before the failure; exceptions from
            ' earlier steps just show the message.
            If pProgDialog IsNot Nothing Then pProgDialog.HideDialog()
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)

        End Try
    End Sub

    ''' <summary>
    ''' Builds the list of layers and fields that FindApLayers must resolve and returns its result
    ''' code. The result is 0 to proceed, 2 if this method itself threw, or any other value
    ''' FindApLayers returns.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer

        Dim found As Integer = 0
        Dim pApLayer As ApLayer
        Dim pField As ApField
        Dim iUseCustForm As Integer = 0

        Try
            Dim p As IProgressor
            p = m_application.StatusBar.ProgressBar
            'if cApLayers has zero items then check if the whole project is empty
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If
            ' Each field is created on the layer's own field set and keyed by its TagName. The
            ' layer is added under its TagName only after all its fields are in place.
            pApLayer = cApLayers.Create("LongestFlowPath3D", True)
            Dim pFields As ApFramework.ApFields
            pFields = pApLayer.Fields
            ' DRAINID is the only MUST field on this layer; the length, slope and elevation fields
            ' that follow are all NOMUST.
            pField = pFields.Create("DRAINID", ApFramework.ApField.ApFieldMustExist.MUST)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("LENGTHMI", ApFramework.ApField.ApFieldMustExist.NOMUST)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SLPFM", ApFramework.ApField.ApFieldMustExist.NOMUST)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SLP1085FM", ApFramework.ApField.ApFieldMustExist.NOMUST)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SLP", ApFramework.ApField.ApFieldMustExist.NOMUST)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("SLP1085", ApFramework.ApField.ApFieldMustExist.NOMUST)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("ELEVUP", ApFramework.ApField.ApFieldMustExist.NOMUST)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("ELEVDS", ApFramework.ApField.ApFieldMustExist.NOMUST)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("ELEV10", ApFramework.ApField.ApFieldMustExist.NOMUST)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("ELEV85", ApFramework.ApField.ApFieldMustExist.NOMUST)
            pFields.Add(pField, pField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' This second layer is created with False, the Geodatabase type and NoDuplicates,
            ' unlike the first layer, which uses the two-argument Create.
            pApLayer = cApLayers.Create("Slp1085Point", False, ApLayer.ApLayerType.Geodatabase, ApLayer.ApLayerCreation.NoDuplicates)
            pFields = pApLayer.Fields
            pField = pFields.Create("HYDROID", ApFramework.ApField.ApFieldMustExist.NOMUST)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("DRAINID", ApFramework.ApField.ApFieldMustExist.NOMUST)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("NAME", ApFramework.ApField.ApFieldMustExist.NOMUST)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("ELEV", ApFramework.ApField.ApFieldMustExist.NOMUST)
            pFields.Add(pField, pField.TagName)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            Dim tag As String = m_caption
            Dim sConfigName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")

            Dim sHelpPathFileName As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sHelpTitle As String = m_caption
            ' These verification and layout values are passed unchanged to FindApLayers along with
            ' the help file and title.
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim userform As ApFramework.ApForm = Nothing
            ' With iUseCustForm at 0, no form is passed and iUseDescName stays 1. Any other value
            ' creates an ApUserForm, and only the value 1 keeps extra fields allowed.
            If iUseCustForm = 0 Then
                userform = Nothing
            Else 'process through userform
                userform = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If
            ' The layer set, configuration node name and help details all go to FindApLayers,
            ' which also writes any message into sMsg.
            found = ApConfig.FindApLayers(cApLayers, sConfigName, sMsg, tag, sHelpPathFileName, sHelpTitle, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, userform, 1)

        Catch ex As Exception
            ' Forcing 2 here, rather than 1, makes OnClick show the exception text prefixed with
            ' "FindLayers,-192".
            found = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        FindLayersR = found
    End Function

End Class
