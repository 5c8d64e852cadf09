' An ArcMap command that asks the user for area, junction and drainage point layers and a search
' tolerance, then stores each area's outlet junction by drainage point proximity. OnCreate enables
' the command only under ArcMap and loads the shared ArcHydroTools.xml configuration once. OnClick
' loads that configuration again if it is still missing, then calls FindLayersR to fill an
' ApLayers collection and read the tolerance from the custom form. It then runs
' StoreAreaOutletsByDrainagePointProximity behind a cancellable progress dialog. FindLayersR
' returns 0 to continue, 1 when the form was cancelled, and any other code with a message that
' OnClick displays.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApFramework.ApStrings
Imports ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework.ApConfigG
Imports Microsoft.VisualBasic.FileIO

<ComClass(CmdStoreAreaOutletsByDrainagePointProximity.ClassId, CmdStoreAreaOutletsByDrainagePointProximity.InterfaceId, CmdStoreAreaOutletsByDrainagePointProximity.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdStoreAreaOutletsByDrainagePointProximity")> _
Public Class CmdStoreAreaOutletsByDrainagePointProximity
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs fix the COM identity that ArcMap registers, so changing them makes the command
    ''' register as a different component.
    ''' </summary>
    Public Const ClassId As String = "8e5859ee-c44b-423f-b388-ed67a7c11d1b"
    Public Const InterfaceId As String = "7ada4f3b-2832-486e-9ce4-d3a55f4c33be"
    Public Const EventsId As String = "21fc1fbb-eac8-4fd1-abd9-fa0e3ed308fa"
#End Region

    ''' <summary>
    ''' Set from the hook in OnCreate and passed to the configuration init in both OnCreate and
    ''' OnClick; it stays Nothing if OnCreate received no hook.
    ''' </summary>
    Private m_application As IApplication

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
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are String.Format escapes for literal braces, so the key ends in the GUID
        ' wrapped in braces, as CLSID keys require.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Adds the class to the ArcMap commands category so ArcMap can list it; Unregister below
        ' must use the same key format.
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

    Public Sub New()
        MyBase.New()

        Try


            ' m_caption is reused later as the dialog caption, help context ID, progress title and
            ' the text of the success message.
            m_category = "Arc Hydro Tools"
            m_caption = "Drainage Point Proximity Method"
            m_message = "Store the ID of the junction that represents the outlet of an area."
            m_toolTip = "Store Area Outlets..."
            m_name = Me.GetType.Name


        Catch ex As Exception
            Trace.WriteLine(ex.Message)

        End Try
    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' Assigning the Object hook to an IApplication field relies on late-bound implicit
            ' conversion.
            m_application = hook

            ' Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            ' Non-ArcMap hosts leave the command disabled and skip loading the configuration.
            If (m_enabled) Then

                ' The loaded check keeps the configuration shared by the toolset from being
                ' initialised again when several commands are created.
                If ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                    ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If


        End If
    End Sub

    Public Overrides Sub OnClick()
        Try

            ' Repeats the load check so a click still works if nothing was loaded during OnCreate.
            If (ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") = False) Then

                ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If


            ' Logging is keyed to bit 2 of the debug level: for example, level 3 (binary 11) logs
            ' and level 1 does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 _
            Then
                ApHydro.ApConfig.Write2Log(Me.GetType.ToString + " first time chking XMLFILE is loaded=" + CStr(ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
            End If

            Dim iRes As Integer
            Dim sStatus As String
            sStatus = String.Empty

            Dim cApLayers As New ApLayers
            Dim searchTolerance As Double
            Dim toleranceUnit As String
            Dim sOpStatus As String

            ' FindLayersR fills cApLayers, searchTolerance and toleranceUnit through ByRef
            ' arguments, and sStatus when it fails.
            iRes = Me.FindLayersR(cApLayers, searchTolerance, toleranceUnit, sStatus)
            If iRes <> 0 Then
                ' Code 1 means the user cancelled the form, so the command exits without a
                ' message.
                If iRes <> 1 Then
                    ApConfigG.ShowMessage(sStatus, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                End If
                Exit Sub
            End If


            Dim pMouseCursor As IMouseCursor = New MouseCursorClass
            pMouseCursor.SetCursor(2)

            ApConfigWork.apProgMgr.SetMsg("Storing Area Outlets based on Drainage Point Proximity...")

            ' The progress dialog and the operation share this cancel tracker, which is how Cancel
            ' in the dialog reaches the running operation.
            Dim pTrackCancel As ITrackCancel = New CancelTrackerClass
            Dim pProgDlgF As ESRI.ArcGIS.Framework.IProgressDialogFactory = New ESRI.ArcGIS.Framework.ProgressDialogFactory
            Dim pProgDlg As IProgressDialog2 = pProgDlgF.Create(pTrackCancel, 0)
            pProgDlg.Description = "Storing area outlets using drainage point proximity method..."
            pProgDlg.Title = m_caption
            pProgDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgDlg.CancelEnabled = True
            Try
                ' sOpStatus receives any status text from the operation; an empty result is
                ' treated as success below.
                StoreAreaOutletsByDrainagePointProximity(cApLayers, searchTolerance, toleranceUnit, ApConfigBasic.ProgDebugLevel, pTrackCancel, Nothing, sOpStatus)
            Finally
                ' Finally hides the dialog even when the operation throws; the exception then
                ' reaches the outer Catch and is shown in a message box.
                pProgDlg.HideDialog()
            End Try
            pTrackCancel = Nothing

            ' VB string comparison treats Nothing as equal to "", so a status left unset also
            ' counts as success.
            If sOpStatus <> "" Then
                MsgBox(sOpStatus, , m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", , m_caption)
            End If


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)

        End Try


    End Sub

    ''' <summary>
    ''' Builds the layer and field specifications, runs the layer-selection form and copies its
    ''' tolerance settings out through ByRef arguments, returning 0, 1 or 2 as its result code.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers,
                                  ByRef searchTolerance As Double,
                                  ByRef toleranceUnit As String,
                                  ByRef sMsg As String) As Integer

        Dim iRes As Integer = 0
        Dim locLayer As ApLayer
        Dim locField As ApField
        Dim iUseCustForm As Integer = 1
        Dim cForm As FormStoreAreaOutletsbyDrainagePointProximity

        Try


            Dim pProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr

            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            'area layer
            locLayer = cApLayers.Create("Area", True)
            With locLayer.Fields
                locField = .Create("HYDROID", ApField.ApFieldMustExist.lMustHave)
                .Add(locField, locField.TagName)

                locField = .Create("JUNCTIONID", ApField.ApFieldMustExist.lHaveOptional)
                .Add(locField, locField.TagName)

            End With
            cApLayers.Add(locLayer, locLayer.TagName)

            'junction layer
            locLayer = cApLayers.Create("HydroJunction", True)
            With locLayer.Fields
                ' On the junction layer HYDROID is optional here, unlike DRAINID, which the
                ' drainage point layer must have.
                locField = .Create("HYDROID", ApField.ApFieldMustExist.lHaveOptional)
                .Add(locField, locField.TagName)

            End With
            cApLayers.Add(locLayer, locLayer.TagName)

            'drainagepoint layer
            locLayer = cApLayers.Create("DrainagePoint", True)
            With locLayer.Fields
                locField = .Create("DRAINID", ApField.ApFieldMustExist.lMustHave)
                .Add(locField, locField.TagName)


            End With
            cApLayers.Add(locLayer, locLayer.TagName)

            Dim sCaption As String = m_caption
            Dim sConfigNode As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApHydro.ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sContextID As String = m_caption
            Dim iUseDescName As Integer = 1
            Dim rForm As ApForm = Nothing
            ' iUseCustForm is fixed at 1, so the custom form is always created and iUseDescName is
            ' always 1; the other branches never run.
            If iUseCustForm = 0 Then
                rForm = Nothing
            Else
                rForm = New FormStoreAreaOutletsbyDrainagePointProximity
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' FindApLayers receives the layer specifications, configuration node, help file,
            ' context ID and custom form, and reports failure through its return code and sMsg.
            iRes = ApHydro.ApConfig.FindApLayers(cApLayers, sConfigNode, sMsg, sCaption, sHelpFile, sContextID, 1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, rForm, 1)

            ' rForm is dereferenced unconditionally, so iUseCustForm must stay nonzero. Cancelling
            ' overrides any FindApLayers result with 1, which OnClick exits on without a message.
            If rForm.bCancelled = True Then
                iRes = 1
            Else
                cForm = rForm
                ' Text is converted to Double implicitly: "100" becomes 100.0, while non-numeric
                ' text throws, which the Catch turns into code 2.
                searchTolerance = cForm.txtSearchTolerance.Text
                ' SelectedItem is converted to String; with no selection toleranceUnit becomes
                ' Nothing.
                toleranceUnit = cForm.cboToleranceUnits.SelectedItem

            End If

        Catch ex As Exception
            ' Any exception yields code 2, so OnClick shows sMsg prefixed with the literal tag.
            iRes = 2
            sMsg = "FindLayers,-192 " & ex.Message

        Finally
            ' Only the typed reference is cleared; rForm keeps its own reference to the form until
            ' the method returns.
            cForm = Nothing

        End Try


        Return iRes

    End Function

End Class
