' Adds an ArcMap command that generates longest flow paths. On click it runs the framework,
' configuration, saved-document and Spatial Analyst checks. FindLayersR then lists the
' DrainageArea layer with its HYDROID field, the FlowDirGrid layer and a LongestFlowPath shapefile
' output, and resolves them through FindApLayers without a custom form. OnClick passes that list,
' the debug level and a cancel tracker to ArcHydroOp.LongestFlowPath under a progress dialog. It
' reports any message or result code and refreshes the map view on success. OnCreate must run
' first so the application object is stored.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Windows.Forms

Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports System.IO

Imports System.Runtime.InteropServices


''' <summary>
''' The GUID constants and the ProgId fix this command's COM identity, and ArcMap finds the command
''' by these values.
''' </summary>
<ComClass(CmdLongestFlowPath.ClassId, CmdLongestFlowPath.InterfaceId, CmdLongestFlowPath.EventsId), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdLongestFlowPath")> _
Public Class CmdLongestFlowPath
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "83ad7c46-9058-4336-b1fb-7e4a3b808020"
    Public Const InterfaceId As String = "3d584618-558c-48c5-929e-e33d2d926341"
    Public Const EventsId As String = "f0c9f253-1b03-4ae1-a2f5-bf023d375748"
#End Region

    ''' <summary>
    ''' Set only by OnCreate from a non-null hook; OnClick hands it to the framework check and the
    ''' saved-document check.
    ''' </summary>
    Private m_application As ESRI.ArcGIS.Framework.IApplication

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' The register and unregister hooks add the class to, or remove it from, the ArcMap commands
    ''' category under the key HKEY_CLASSES_ROOT\CLSID\{guid}.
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
        'Required for ArcGIS Component Category Registrar support
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

#End Region

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    '
    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Longest Flow Path"
            ' The caption doubles as the status-bar message and the tooltip.
            m_message = m_caption
            m_toolTip = m_caption

            m_name = Me.GetType().Name

        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ' BaseCommand
    ' overrides the OnCreate interface 
    ' enables this command only in ArcMap
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' Without a hook, neither the application nor the enabled flag is set here.
        If Not hook Is Nothing Then
            m_application = hook
            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            If (m_enabled = False) Then Exit Sub

        End If
    End Sub

    ' BaseCommand
    ' runs when the user clicks the corresponding menu item or toolbar button for this command
    Public Overrides Sub OnClick()

        Try

            ' The command stops if the framework is not loaded or the document fails the saved
            ' check; the XML configuration is initialized the first time it is needed.
            If Not ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString()) Then
                Exit Sub
            End If
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
            End If
            If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) Then
                Exit Sub
            End If
            ' The log line is written only when bit 2 of the debug level is set: 2 or 7 logs it,
            ' while 1 or 5 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString + " first time chking XMLFILE is loaded=" + CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
            End If

            Dim sSAMessage As String

            'Check for Spatial Analyst extension
            Call RasterHelper.CheckSpatialAnalystLicense(sSAMessage)
            ' Any text from the license check is shown and ends the command before the layers are
            ' resolved.
            If sSAMessage <> "" Then
                MsgBox(sSAMessage, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            Dim sMsg As String = ""
            Dim cApLayers As ApLayers
            ' cApLayers starts as Nothing and is created inside FindLayersR, which fills it
            ' through its ByRef parameter.
            Dim iFindL_Result As Integer = FindLayersR(cApLayers, sMsg)

            ' A cancel exits silently and success goes on; every other result shows the message
            ' FindLayersR put in sMsg.
            Select Case iFindL_Result
                Case eFunctionResult.eFunctionCancel
                    Exit Sub
                Case eFunctionResult.eFunctionSuccess
                Case Else
                    ApConfigG.ShowMessage(sMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                    Exit Sub
            End Select

            Dim pCancelTracker As ITrackCancel = New CancelTracker()
            ' The progress dialog and LongestFlowPath share pCancelTracker, which is how the
            ' enabled Cancel button reaches the operation.
            Dim proBar As IProgressDialog2 = New ProgressDialogFactory().Create(pCancelTracker, 0)
            proBar.Description = "Generating longest flow path..."
            proBar.Title = m_caption
            proBar.Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral
            proBar.CancelEnabled = True

            Dim iRes1 As Integer
            ' The Finally block closes the progress window even when LongestFlowPath throws; the
            ' outer Catch then shows the exception text.
            Try
                iRes1 = ArcHydroOp.LongestFlowPath(cApLayers, _
                      ApConfigBasic.ProgDebugLevel, _
                      pCancelTracker, Nothing, sSAMessage)
            Finally
                proBar.HideDialog()
            End Try
            pCancelTracker = Nothing

            ' The message is checked before the return code, so any text left in sSAMessage is
            ' shown and ends the command, whatever iRes1 is.
            If sSAMessage <> "" Then
                MsgBox(sSAMessage, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If
            ' Any nonzero result exits here. Results other than eFunctionNoInput and cancel (20000)
            ' are reported as not completed.
            If iRes1 <> 0 Then
                If iRes1 <> eFunctionResult.eFunctionNoInput AndAlso iRes1 <> 20000 Then
                    MsgBox(m_caption + " did not complete.", MsgBoxStyle.OkOnly, m_caption)
                End If
                Exit Sub
            End If

            ' This code does not add the output layer to the map; it only refreshes the active
            ' view before reporting success.
            ApConfigWork.apProgMgr.pMxDoc.ActiveView.Refresh()
            MsgBox(m_caption + " successfully completed.", MsgBoxStyle.OkOnly, m_caption)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)

        End Try

    End Sub
    ''' <summary>
    ''' Builds the layer list and resolves it through FindApLayers with no custom form, then returns
    ''' FindApLayers' result unchanged, or eFunctionFailure with sMsg set when an exception occurs.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, _
                                ByRef sMsg As String) As Integer

        Dim iNumNeeded As Integer = 0

        Dim pApLayer As ApLayer
        Dim pApField As ApField
        Dim iUseCustForm As Integer = 0


        Try

            Dim pProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr


            ' A list passed in is extended, and a missing one is created, so the ByRef result is
            ' never left as Nothing when no exception occurs.
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            'Required layers
            'Add DrainageArea

            pApLayer = cApLayers.Create("DrainageArea", True)
            ' DrainageArea must carry an integer HYDROID field, marked mSelect.
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.mSelect, esriFieldType.esriFieldTypeInteger)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("FlowDirGrid", True)  'IsOptional = True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            'Add LongestFlowPath as a shapefile layer
            pApLayer = cApLayers.Create("LongestFlowPath", False, ApLayer.ApLayerType.ApShapefileLayer, ApLayer.ApLayerCreation.ApCanCreateIfNotExist)
            With pApLayer.Fields

                pApField = .Create("HYDROID", ApField.ApFieldMustExist.mRequired)
                .Add(pApField, pApField.TagName)

                pApField = .Create("DRAINID", ApField.ApFieldMustExist.mRequired)
                .Add(pApField, pApField.TagName)


            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)


            Dim titleTxt As String = m_caption
            ' The title and help chapter are both the caption, and the help path joins the
            ' executable path with the configured help file name.
            Dim sConfigNodeName As String = ApConfig.ConfigNodeName("ArcHydroTools.xml")
            Dim helpFileName As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim helpFileChapter As String = m_caption
            ' These verify, column, gap, width and character-ratio values go unchanged into
            ' FindApLayers.
            Dim iVerify As Integer = 1

            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100

            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8

            Dim iUseDescName As Integer = 1
            Dim userForm As ApForm = Nothing

            ' iUseCustForm is 0 here, so no form is built and FindApLayers receives Nothing with dialog
            ' type 0.
            Select Case iUseCustForm
                Case 0  'No Dialog at all
                    userForm = Nothing


                Case Else  'Dialog with GDB and related WS
                    userForm = New ApUserForm
                    If iUseCustForm = 1 Then
                        iUseDescName = 1
                    Else
                        iUseDescName = 0
                    End If

            End Select

            iNumNeeded = ApConfig.FindApLayers(cApLayers, sConfigNodeName, sMsg, _
                                         titleTxt, helpFileName, helpFileChapter, _
                                         iVerify, iUseCustForm, nCols, _
                                         iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, _
                                         userForm, 1)

            If iUseCustForm > 0 Then
                Dim OuserForm As ApUserForm = userForm
                sMsg = "The Text you enntered: " + OuserForm.txtCust.Text
                sMsg = sMsg & vbCrLf & "oUserForm.rbAM.Checked " & CType(OuserForm.rbAM.Checked, String) & vbCrLf & _
                                      "oUserForm.rbPM.Checked " & CType(OuserForm.rbPM.Checked, String)
                MsgBox(sMsg)
                OuserForm.Close()
                OuserForm = Nothing

            End If
        Catch ex As Exception
            ' Any exception while building the list or resolving it becomes eFunctionFailure,
            ' which OnClick reports by showing sMsg.
            iNumNeeded = eFunctionResult.eFunctionFailure
            sMsg = "FindLayers,-192 " + ex.Message

        End Try
        ' OnClick continues only if this value equals eFunctionSuccess, so FindApLayers' own code
        ' decides whether the flow path step runs.
        FindLayersR = iNumNeeded
    End Function

End Class
