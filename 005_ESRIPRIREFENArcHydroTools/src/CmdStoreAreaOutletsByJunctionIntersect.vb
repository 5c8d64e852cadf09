' An ArcMap command that asks the user for area and junction layers, a search tolerance and four
' check options, then stores each area's outlet junction by the junction intersect method.
' OnCreate enables the command only under ArcMap and loads the shared ArcHydroTools.xml
' configuration if needed. OnClick loads that configuration again if it is still absent, calls
' FindLayersR to fill an ApLayers collection and read the form's settings, then runs
' StoreAreaOutletsByJunctionIntersect behind a cancellable progress dialog. FindLayersR returns 0
' to go on, 1 on cancel, and other codes with a message that OnClick shows.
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


<ComClass(CmdStoreAreaOutletsByJunctionIntersect.ClassId, CmdStoreAreaOutletsByJunctionIntersect.InterfaceId, CmdStoreAreaOutletsByJunctionIntersect.EventsId), _
ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdStoreAreaOutletsByJunctionIntersect")> _
Public Class CmdStoreAreaOutletsByJunctionIntersect
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs are the COM identity ArcMap registers; altering them registers the command as a
    ''' new component.
    ''' </summary>
    Public Const ClassId As String = "2032b3a0-3ee7-4851-b697-869bb93e52ac"
    Public Const InterfaceId As String = "171f9bb0-0194-4057-b2dd-6bedbdae029e"
    Public Const EventsId As String = "137906eb-c4e8-4e57-8f4e-fbb06f39cf77"
#End Region

    ''' <summary>
    ''' Captured from the hook in OnCreate and reused for configuration init in OnCreate and
    ''' OnClick; it remains Nothing if no hook was given.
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
        ' In String.Format the doubled braces escape to literal braces, giving the braced GUID
        ' form used under CLSID.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Puts the class into the ArcMap commands category; Unregister must build an identical key
        ' to remove it.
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


            ' m_caption also serves as the dialog caption, help context ID, progress title and
            ' success text.
            m_category = "Arc Hydro Tools"
            m_caption = "Junction Intersect Method"
            m_message = "Store the ID of the junction that represents the outlet of an area."
            m_toolTip = "Store Area Outlets..."
            m_name = Me.GetType.Name


        Catch ex As Exception
            Trace.WriteLine(ex.Message)

        End Try
    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' The Object hook is stored into an IApplication field through late-bound implicit
            ' conversion.
            m_application = hook

            ' Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            ' When the host isn't ArcMap the command stays disabled and configuration isn't
            ' loaded.
            If (m_enabled) Then

                ' Checking first avoids reinitialising configuration that sibling commands in the
                ' toolset may already have loaded.
                If ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                    ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If


        End If
    End Sub

    Public Overrides Sub OnClick()
        Try

            ' Loading again here covers a click when nothing was loaded during OnCreate.
            If (ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") = False) Then

                ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If


            ' Only bit 2 of the debug level turns on this log line: level 2 or 3 logs, level 1
            ' does not.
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
            ' The four flags come from the form's check boxes and are passed unchanged to the
            ' intersect operation.
            Dim bOutletInArea As Boolean
            Dim bOutletNearBoundary As Boolean
            Dim bCheckUpDownLenghts As Boolean
            Dim bCheckWithinArea As Boolean
            Dim sOpStatus As String


            ' All settings come back through ByRef arguments; sStatus is set only on failure.
            iRes = Me.FindLayersR(cApLayers, searchTolerance, toleranceUnit, bOutletInArea, bOutletNearBoundary, bCheckUpDownLenghts, bCheckWithinArea, sStatus)
            If iRes <> 0 Then
                ' Code 1 marks a cancelled form, so nothing is shown before exiting.
                If iRes <> 1 Then
                    ApConfigG.ShowMessage(sStatus, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                End If
                Exit Sub
            End If


            Dim pMouseCursor As IMouseCursor = New MouseCursorClass
            pMouseCursor.SetCursor(2)

            ApConfigWork.apProgMgr.SetMsg("Storing Area Outlets based on Junction Intersect Method...")

            ' The dialog and the operation share this tracker, so pressing Cancel in the dialog is
            ' seen by the operation.
            Dim pTrackCancel As ITrackCancel = New CancelTrackerClass
            Dim pProgDlgF As ESRI.ArcGIS.Framework.IProgressDialogFactory = New ESRI.ArcGIS.Framework.ProgressDialogFactory
            Dim pProgDlg As IProgressDialog2 = pProgDlgF.Create(pTrackCancel, 0)
            pProgDlg.Description = "Storing area outlets using junction intersect method..."
            pProgDlg.Title = m_caption
            pProgDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgDlg.CancelEnabled = True

            Try
                ' Argument order differs from the form's order: the two outlet-location flags come
                ' before the tolerance, and the two length flags follow the unit.
                StoreAreaOutletsByJunctionIntersect(cApLayers, bOutletInArea, bOutletNearBoundary, searchTolerance, toleranceUnit, bCheckUpDownLenghts, bCheckWithinArea, ApConfigBasic.ProgDebugLevel, pTrackCancel, Nothing, sOpStatus)
            Finally
                ' The dialog is hidden even if the operation throws, and the outer Catch then
                ' reports the exception.
                pProgDlg.HideDialog()
            End Try
            pTrackCancel = Nothing

            ' Nothing compares equal to "" in VB, so an unset status also shows the success
            ' message.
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
    ''' Declares the required layers and fields, shows the custom form, and copies its tolerance and
    ''' four check box values out through ByRef arguments, returning 0, 1 or 2 as its result code.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers,
                         ByRef searchTolerance As Double,
                         ByRef toleranceUnit As String,
                         ByRef bOutletInArea As Boolean,
                         ByRef bOutletNearBoundary As Boolean,
                         ByRef bCheckUpDownLenghts As Boolean,
                         ByRef bCheckWithinArea As Boolean,
                         ByRef sMsg As String) As Integer

        Dim iRes As Integer = 0
        Dim locLayer As ApLayer
        Dim locField As ApField
        Dim iUseCustForm As Integer = 1
        Dim cForm As FormStoreAreaOutletsbyJunctionIntersect

        Try


            Dim pProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr

            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            'area layer
            locLayer = cApLayers.Create("Area", True)
            ' Here the area layer needs only an optional JUNCTIONID, while the junction layer must
            ' have HYDROID.
            With locLayer.Fields
                locField = .Create("JUNCTIONID", ApField.ApFieldMustExist.lHaveOptional)
                .Add(locField, locField.TagName)

            End With
            cApLayers.Add(locLayer, locLayer.TagName)

            'junction layer
            locLayer = cApLayers.Create("HydroJunction", True)
            With locLayer.Fields
                locField = .Create("HYDROID", ApField.ApFieldMustExist.lMustHave)
                .Add(locField, locField.TagName)
            End With
            cApLayers.Add(locLayer, locLayer.TagName)

            Dim sCaption As String = m_caption
            Dim sConfigNode As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApHydro.ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sContextID As String = m_caption
            Dim iUseDescName As Integer = 1
            Dim rForm As ApForm = Nothing
            ' iUseCustForm is always 1, so the custom form is always built with iUseDescName 1 and
            ' the other branches are dead.
            If iUseCustForm = 0 Then
                rForm = Nothing
            Else
                rForm = New FormStoreAreaOutletsbyJunctionIntersect
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' FindApLayers takes the layer specifications, configuration node, help file, context
            ' ID and the custom form, returning a status code with sMsg filled on failure.
            iRes = ApHydro.ApConfig.FindApLayers(cApLayers, sConfigNode, sMsg, sCaption, sHelpFile, sContextID, 1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, rForm, 1)

            ' rForm is read without a null check, so iUseCustForm must stay nonzero. A cancelled dialog
            ' replaces any code from FindApLayers with 1, and OnClick treats 1 as a silent exit.
            If rForm.bCancelled = True Then
                iRes = 1
            Else
                cForm = rForm
                ' Implicit Double conversion: "25" gives 25.0, but non-numeric text throws and
                ' becomes code 2 through the Catch.
                searchTolerance = cForm.txtSearchTolerance.Text
                ' With no unit selected, SelectedItem converts to Nothing.
                toleranceUnit = cForm.cboToleranceUnits.SelectedItem
                ' Each check box maps to one flag; none are validated against each other here.
                bCheckUpDownLenghts = cForm.chkUpDownLengths.Checked
                bCheckWithinArea = cForm.chkLengthInArea.Checked
                bOutletInArea = cForm.chkJunctionInArea.Checked
                bOutletNearBoundary = cForm.chkNearAreaBoundary.Checked


            End If

        Catch ex As Exception
            ' Exceptions return code 2 so OnClick displays sMsg, which starts with a fixed literal
            ' tag.
            iRes = 2
            sMsg = "FindLayers,-192 " & ex.Message

        Finally
            ' Clearing cForm drops only the typed reference; rForm still holds the form until the
            ' method ends.
            cForm = Nothing

        End Try

        Return iRes

    End Function

End Class
