' An ArcMap command that fills FROMNODE and TONODE integer attributes on a line layer. FindLayersR
' describes a layer tagged "Line" with those two fields and resolves it through
' ApConfig.FindApLayers. OnClick then fetches that layer by the same tag and passes it alone to
' ArcHydroOp.GenerateFromNodeToNode, under a cancellable progress dialog. The application hook
' saved in OnCreate and the lazily loaded ArcHydroTools.xml configuration must both be in place
' before the click's ApConfig calls.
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
''' The ProgId and the three GUID constants give this command its COM identity, which ArcMap uses to
''' create it.
''' </summary>
<ComClass(CmdGenerateFNTN.ClassId, CmdGenerateFNTN.InterfaceId, CmdGenerateFNTN.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdGenerateFNTN")> _
Public Class CmdGenerateFNTN
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "f5788064-5a2d-4b60-a6cc-2757855a1790"
    Public Const InterfaceId As String = "d96a5d14-f4d4-422c-b08b-7478e5709987"
    Public Const EventsId As String = "13b7d9c4-c770-4d1a-aa91-74ce10c45bf2"
#End Region


    ''' <summary>
    ''' Assigned only in OnCreate; FindLayersR reads its status bar, and a missing hook surfaces
    ''' there as found = 2.
    ''' </summary>
    Private m_application As IApplication

#Region "COM Registration Function(s)"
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
        ' String.Format turns the doubled braces into literal braces, giving
        ' HKEY_CLASSES_ROOT\CLSID\{f5788064-5a2d-4b60-a6cc-2757855a1790}, which MxCommands files
        ' under the ArcMap commands category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' Caption, message and tooltip are what ArcMap shows for the command; m_name follows the
    ''' class's runtime type name.
    ''' </summary>
    Public Sub New()
        Try
            MyBase.m_category = "Arc Hydro Tools" 'localizable text 
            MyBase.m_caption = "Generate From/To Node for Lines"  'localizable text 
            MyBase.m_message = "Generate From_Node and To_Node attributes in a line feature class" 'localizable text 
            MyBase.m_toolTip = "Generate From/To Node for Lines" 'localizable text
            MyBase.m_name = MyBase.GetType.Name  'unique id, non-localizable 
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The command is enabled only when the hook is an ArcMap application, and only then is
            ' the configuration loaded.
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                MyBase.m_enabled = True
            Else
                MyBase.m_enabled = False
            End If
            If MyBase.m_enabled = True Then
                If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                    'load configuration from xml file
                    Call ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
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

            'find open layers
            Dim cApLayers As ApLayers = New ApLayers
            Dim found As Integer = FindLayersR(cApLayers, sMsg)
            If found <> 0 Then
                ' A result of 1 leaves silently; every other nonzero code shows sMsg, so an
                ' exception caught in FindLayersR is always reported.
                If found = 1 Then Exit Sub
                ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, Nothing, False, -1L)
                Exit Sub
            End If

            ' The tag "Line" must match the one used in FindLayersR, or no layer is found under
            ' it.
            Dim pApLayer As ApLayer = cApLayers.GetApLayerByTagName("Line")
            Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = New ESRI.ArcGIS.Display.CancelTrackerClass
            Dim pProgDialog As ESRI.ArcGIS.Framework.IProgressDialog2
            ' The dialog is created around the tracker handed to GenerateFromNodeToNode, so its
            ' cancel button reaches that operation.
            pProgDialog = New ESRI.ArcGIS.Framework.ProgressDialogFactoryClass().Create(pTrackCancel, 0)
            With pProgDialog
                .Description = "Populating FROM_NODE and TO_NODE fields for lines..."
                .Title = m_caption
                .Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral
                .CancelEnabled = True
            End With

            ' The Finally block hides the dialog even when GenerateFromNodeToNode throws. The
            ' exception then reaches the outer Catch and is shown in a message box.
            Try
                ' Only the single "Line" layer is passed, along with the debug level, the tracker
                ' and the string "0.000000". Errors come back in sErrMsg.
                ArcHydroOp.GenerateFromNodeToNode(pApLayer, ApConfigBasic.ProgDebugLevel, pTrackCancel, Nothing, sErrMsg, "0.000000")
            Finally
                pProgDialog.HideDialog()
            End Try
            pTrackCancel = Nothing
            ' An empty sErrMsg is reported as success; any text is shown as the failure message.
            If sErrMsg <> "" Then
                MsgBox(sErrMsg, MsgBoxStyle.OkOnly, m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)

        End Try
    End Sub


    ''' <summary>
    ''' Describes the one layer this command needs and returns the FindApLayers result. It returns
    ''' 2, with a "FindLayers,-192" message, if anything here throws.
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
                ' Because cApLayers is ByRef, a new collection made here becomes the caller's
                ' collection.
                cApLayers = New ApLayers
            End If
            Dim pFields As ESRI.PRIREFEN.ApFramework.ApFields
            pApLayer = cApLayers.Create("Line", True)
            pFields = pApLayer.Fields
            ' Both fields are NOMUST and declared with an explicit integer field type, unlike the
            ' flow path command, whose fields carry no type.
            pField = pFields.Create("FROMNODE", ApFramework.ApField.ApFieldMustExist.NOMUST, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("TONODE", ApFramework.ApField.ApFieldMustExist.NOMUST, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger)
            pFields.Add(pField, pField.TagName)
            ' The layer is registered under its TagName after its fields are added, which is the
            ' name OnClick later looks up.
            cApLayers.Add(pApLayer, pApLayer.TagName)

            Dim tag As String = m_caption
            Dim sConfigName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            ' The help file path is the executable path joined directly to the configured help
            ' file name.
            Dim sHelpPathFileName As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sHelpTitle As String = m_caption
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
            ' All layout and help settings pass through unchanged, and the trailing 1 is a fixed
            ' argument of this call.
            found = ApConfig.FindApLayers(cApLayers, sConfigName, sMsg, tag, sHelpPathFileName, sHelpTitle, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, userform, 1)

        Catch ex As Exception
            ' Using 2 rather than 1 makes OnClick display the message instead of exiting silently.
            found = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        FindLayersR = found
    End Function

End Class
