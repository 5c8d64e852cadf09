' Two ArcMap commands, each registered in the ArcMap command category, gather their layers through
' the framework's layer dialog and then run one Arc Hydro operation behind a cancelable progress
' dialog. OnCreate enables a command only inside ArcMap and loads the shared ArcHydroTools.xml
' configuration if it is not yet loaded. OnClick checks the configuration again and calls
' FindLayersR, which builds an ApLayers set of tagged layer requests and returns 0 to proceed, 1
' to stop quietly, or any other value to show a message. On 0, the ArcHydroOp routine runs with
' the resolved layers, the dialog is hidden in a Finally block, and the returned error text or a
' success message is shown. The flow direction command also checks the Spatial Analyst license
' first and adds the FlowDirGrid raster it produces to the map with symbology.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

#Region "CmdFlowPathParametersfrom2DLine"
''' <summary>
''' Command that works in ArcMap/Map/PageLayout
''' </summary>
<ComClass(CmdFlowPathParametersfrom2DLine.ClassId, CmdFlowPathParametersfrom2DLine.InterfaceId, CmdFlowPathParametersfrom2DLine.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdFlowPathParametersfrom2DLine")> _
Public Class CmdFlowPathParametersfrom2DLine
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' ClassId is the CLSID given to ComClass, and registerType.GUID reads it back when the
    ''' registry key is built, so changing it gives the command a new COM identity that must be
    ''' registered again.
    ''' </summary>
    Public Const ClassId As String = "93cd2da4-61a9-4eaa-91fa-d9a73ffc5723"
    Public Const InterfaceId As String = "186cfd40-c267-43e7-90a2-4d0bdf0c5766"
    Public Const EventsId As String = "5b986b4c-3032-4efb-9eec-1ebdd9ba8001"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs during COM registration of the assembly; ComVisible False keeps it out of the COM
    ''' interface.
    ''' </summary>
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

    ''' <summary>
    ''' The doubled braces in the format string become literal braces, so the key ends in the braced
    ''' GUID, e.g. HKEY_CLASSES_ROOT\CLSID\{93cd2da4-...}, which MxCommands registers in the ArcMap
    ''' commands category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Mirrors the registration key exactly, so the same CLSID entry is removed from the category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
    ''' <summary>
    ''' Set in OnCreate from the hook and handed to ApConfig.init whenever OnClick finds the
    ''' configuration not loaded.
    ''' </summary>
    Private m_application As IApplication
    ''' <summary>
    ''' Only fills the BaseCommand text fields; an exception is written to the trace rather than
    ''' rethrown, so construction never fails here.
    ''' </summary>
    Public Sub New()
        Try
            m_category = "Arc Hydro Tools" 'localizable text 
            m_caption = "Flow Path Parameters from 2D Line" 'localizable text 


            m_message = "Determine flow path Parameters" 'localizable text 
            m_toolTip = "Determine flow path Parameters" 'localizable text 
            m_name = Me.GetType().Name 'unique id, non-localizable
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' When hook is Nothing nothing is set, so m_application stays Nothing and m_enabled keeps its
    ''' default.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
            'check if framework is initialized appropriately and load it if not
            If m_enabled Then
                ' Both commands test the same file name, so whichever is created first loads the
                ' configuration and later ones skip init.
                If Not (ApConfig.XMLLoaded("ArcHydroTools.xml")) Then
                    Call ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If
        End If
    End Sub


    Public Overrides Sub OnClick()

        Try
            ' Repeats the OnCreate check because OnCreate skips loading when the hook is Nothing
            ' or not ArcMap.
            If Not (ApConfig.XMLLoaded("ArcHydroTools.xml")) Then
                Call ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' Tests bit 2 of the debug level: a level of 3 (binary 11) writes this log line, a
            ' level of 1 does not.
            If ((ApConfigBasic.ProgDebugLevel And 2) = 2) Then
                Call ApConfig.Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
            End If

            Dim sMSg As String = ""
            ' Default text, passed ByRef to FindLayersR; it is shown only if FindLayersR fails and
            ' the text is not replaced.
            sMSg = Me.GetType().Name & ".Click() is to be implemented."

            Dim pApLayers As New ApLayers

            ' 0 means the layers were resolved; 1 returns silently, as for a canceled dialog; any
            ' other value shows sMSg, e.g. 2 from the exception handler in FindLayersR.
            Dim rFindLayers As Integer = FindLayersR(pApLayers, sMSg)
            If Not (rFindLayers) = 0 Then
                If rFindLayers = 1 Then
                    Exit Sub ' canceled
                Else
                    Call ApConfigG.ShowMessage(sMSg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                End If
                Exit Sub
            End If
            CType(New MouseCursorClass(), IMouseCursor).SetCursor(2)
            Call ApConfigWork.apProgMgr.SetMsg("Computing Flow Path Parameters from 2D Line...")
            ' The same tracker is given to the progress dialog and to the operation, so the
            ' dialog's Cancel button can reach the computation.
            Dim pTrackCancel As ITrackCancel = New CancelTrackerClass()

            Dim pProgDialogFact As IProgressDialogFactory = New ProgressDialogFactoryClass()
            Dim pProgressDlg As IProgressDialog2 = pProgDialogFact.Create(pTrackCancel, 0)
            pProgressDlg.Description = "Computing flow path parameters from 2D line..."
            pProgressDlg.Title = m_caption
            pProgressDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgressDlg.CancelEnabled = True

            '---make sure the details are filled since CreateLayerFC requires the details
            For Each lyr As ApLayer In pApLayers.Values
                ' Only feature layers get their field details filled; layers of any other type go
                ' through unchanged.
                If lyr.LayerType = ApLayer.ApLayerType.Feature Then
                    Call ApConfigWork.pApUtilsGen.AllFieldsOk(ApConfigWork.pApp, lyr, lyr.Fields, Nothing, "")
                End If
            Next

            ' Left unassigned, sErr is Nothing, and VB compares Nothing equal to "", so if the
            ' operation never sets it the success message is shown.
            Dim sErr As String
            Try
                Call ArcHydroOp.ComputeFlowPathParametersfrom2DLine(pApLayers, ApConfigBasic.ProgDebugLevel, pTrackCancel, Nothing, sErr)
            Finally
                pProgressDlg.HideDialog()
            End Try
            pTrackCancel = Nothing
            pProgressDlg = Nothing


            ' Any non-empty error text from the operation is reported instead of the success
            ' message.
            If Not (sErr = "") Then
                MsgBox(sErr, MsgBoxStyle.OkOnly, m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try


    End Sub


    ''' <summary>
    ''' Builds the layer requests under fixed tag names and lets ApConfig.FindApLayers resolve them
    ''' through its dialog; the result is that function's return value, or 2 with a
    ''' "FindLayers,-192" message when an exception occurs.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer


        '---find the layers and set the properties.
        FindLayersR = 0
        Dim pApLayer As ApLayer
        Dim pApField As ApField
        Try
            Dim pApProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr

            ' cApLayers is ByRef, so a Nothing argument is replaced and the caller receives the
            ' new collection.
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If

            ' LongestFlowPath: DRAINID is requested with ApFieldMustExist.yes, and every computed
            ' parameter field that follows with ApFieldMustExist.need.
            pApLayer = cApLayers.Create("LongestFlowPath", True)
            With pApLayer.Fields
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.yes)
                .Add(pApField, pApField.TagName)
                pApField = .Create("LENGTHMI", ApField.ApFieldMustExist.need)
                .Add(pApField, pApField.TagName)

                pApField = .Create("SLPFM", ApField.ApFieldMustExist.need)
                .Add(pApField, pApField.TagName)
                pApField = .Create("SLP1085FM", ApField.ApFieldMustExist.need)
                .Add(pApField, pApField.TagName)
                pApField = .Create("SLP", ApField.ApFieldMustExist.need)
                .Add(pApField, pApField.TagName)
                pApField = .Create("SLP1085", ApField.ApFieldMustExist.need)
                .Add(pApField, pApField.TagName)
                pApField = .Create("ELEVUP", ApField.ApFieldMustExist.need)
                .Add(pApField, pApField.TagName)
                pApField = .Create("ELEVDS", ApField.ApFieldMustExist.need)
                .Add(pApField, pApField.TagName)
                pApField = .Create("ELEV10", ApField.ApFieldMustExist.need)
                .Add(pApField, pApField.TagName)
                pApField = .Create("ELEV85", ApField.ApFieldMustExist.need)
                .Add(pApField, pApField.TagName)

            End With
            ' Layers are keyed by TagName, the name under which the operation looks them up.
            Call cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("RawDEM", True)


            Call cApLayers.Add(pApLayer, pApLayer.TagName)

            ' Slp1085Point is a feature layer whose creation setting is yesAddtoMap; its four
            ' fields are all requested as need.
            pApLayer = cApLayers.Create("Slp1085Point", False, ApLayer.ApLayerType.Feature, ApLayer.ApLayerCreation.yesAddtoMap)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.need)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.need)
                .Add(pApField, pApField.TagName)
                pApField = .Create("NAME", ApField.ApFieldMustExist.need)
                .Add(pApField, pApField.TagName)
                pApField = .Create("ELEV", ApField.ApFieldMustExist.need)
                .Add(pApField, pApField.TagName)
            End With
            Call cApLayers.Add(pApLayer, pApLayer.TagName)

            '---get the layers
            Dim ss As String = m_caption
            ' The configuration node and help file path are looked up here, after all layer
            ' requests have been added.
            Dim sConfigNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpfile As String = ApConfig.getExePath & ApConfigAHT.helpFileName

            Dim sHelpTopic As String = m_caption
            ' These values set dialog verification, column count, spacing, minimum widths and the
            ' character width factor, and are passed unchanged to FindApLayers.
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iUseCustForm As Integer = 0
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1

            Dim pApForm As ApForm = Nothing
            ' iUseCustForm is fixed at 0, so pApForm stays Nothing and iUseDescName stays 1. The
            ' other branch runs only if that value is changed.
            If iUseCustForm = 0 Then
                pApForm = Nothing
            Else
                pApForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' Whatever FindApLayers returns is passed straight back to OnClick, which acts on it
            ' as described there.
            FindLayersR = ApConfig.FindApLayers(cApLayers, sConfigNodeName, sMsg, ss, sHelpfile, sHelpTopic, iVerify, iUseCustForm, nCols,
                                                    iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pApForm, 1)

        Catch ex As Exception
            ' Any exception is mapped to 2 so OnClick reports sMsg instead of treating it as a
            ' cancel.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

    End Function

End Class
#End Region

#Region "CmdFlowDirection"
''' <summary>
''' Command that works in ArcMap/Map/PageLayout
''' </summary>
<ComClass(CmdFlowDirection.ClassId, CmdFlowDirection.InterfaceId, CmdFlowDirection.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdFlowDirection")> _
Public Class CmdFlowDirection
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' COM identity of this command, read back through registerType.GUID at registration time; it
    ''' must stay distinct from the other command's GUIDs.
    ''' </summary>
    Public Const ClassId As String = "a94cc194-3b8c-41ca-9778-826068fc37cd"
    Public Const InterfaceId As String = "43590163-3ce1-4aa5-9119-1d3ee742340f"
    Public Const EventsId As String = "f68c4c67-566f-45eb-aeb4-14741a98a4f0"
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

    ''' <summary>
    ''' Same registry key form as the other command, built from this class's GUID.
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
    ''' <summary>
    ''' Set from the hook in OnCreate and used by ApConfig.init in OnClick.
    ''' </summary>
    Private m_application As IApplication
    ''' <summary>
    ''' Text fields only; an exception is traced, not rethrown.
    ''' </summary>
    Public Sub New()
        Try
            m_category = "Arc Hydro Tools" 'localizable text 
            m_caption = "Flow Direction" 'localizable text 
            m_message = "Determine flow direction grid for a DEM" 'localizable text 
            m_toolTip = "Flow Direction" 'localizable text 
            m_name = Me.GetType().Name 'unique id, non-localizable
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Enabled only when the hook is an ArcMap application; the shared configuration is loaded here
    ''' if needed.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If
            'check if framework is initialized appropriately and load it if not
            If m_enabled Then
                If Not (ApConfig.XMLLoaded("ArcHydroTools.xml")) Then
                    Call ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Runs the license check, layer selection, flow direction operation and map display in that
    ''' order, stopping at the first step that fails.
    ''' </summary>
    Public Overrides Sub OnClick()

        Try
            If Not (ApConfig.XMLLoaded("ArcHydroTools.xml")) Then
                Call ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            If ((ApConfigBasic.ProgDebugLevel And 2) = 2) Then
                Call ApConfig.Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
            End If

            'Check Spatial Analyst
            Dim sErr As String
            ' The license is checked before the layer dialog opens, so without Spatial Analyst no
            ' layers are requested.
            Call RasterHelper.CheckSpatialAnalystLicense(sErr)
            If Not (sErr = "") Then
                MsgBox(sErr, vbInformation, m_caption)
                Exit Sub
            End If

            Dim sMSg As String = ""
            Dim pApLayers As New ApLayers
            ' In the If test a nonzero integer converts to True, so any code other than 0 stops
            ' here and only 2 or higher shows sMSg.
            Dim iRet As Integer = FindLayersR(pApLayers, sMSg)
            If iRet Then
                If iRet = 1 Then
                    Exit Sub ' canceled
                Else
                    Call ApConfigG.ShowMessage(sMSg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1L)
                End If
                Exit Sub
            End If

            Dim pTrackCancel As ITrackCancel = New CancelTrackerClass()

            Dim pProgDialogFact As IProgressDialogFactory = New ProgressDialogFactoryClass()
            Dim pProgressDlg As IProgressDialog2 = pProgDialogFact.Create(pTrackCancel, 0)
            pProgressDlg.Description = "Computing flow direction..."
            pProgressDlg.Title = m_caption
            pProgressDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgressDlg.CancelEnabled = True


            Try
                ' sErr is reused from the license check, which left it empty on this path, so any
                ' text now comes from FlowDirection.
                Call ArcHydroOp.FlowDirection(pApLayers, pTrackCancel, Nothing, sErr)
            Finally
                pProgressDlg.HideDialog()
            End Try
            pTrackCancel = Nothing


            If Not (sErr = "") Then
                MsgBox(sErr, MsgBoxStyle.OkOnly, m_caption)
            Else
                'display the output
                Dim pApLayer As ApLayer = pApLayers.GetApLayerByTagName("FlowDirGrid")
                ' The output raster is opened from the full data path of the FlowDirGrid layer
                ' resolved for this run, and is added only when sErr is empty.
                Dim prasName As IRasterDataset = New GPUtilities().OpenRasterDatasetFromString(pApLayer.FullDataPathFC)

                ' The raster is added to the map under the ApLayer's name, and symbology for that
                ' layer is then applied.
                ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, prasName, pApLayer.Name, False, False)
                Call ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pApLayer, False)

                MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try


    End Sub


    ''' <summary>
    ''' Requests HydroDEM as input, ExtWallPoly as optional, and FlowDirGrid as an output, then
    ''' resolves them with FindApLayers; returns 0, 1, or 2 on an exception.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer


        '---find the layers and set the properties.
        FindLayersR = 0
        Dim pApLayer As ApLayer
        Try
            Dim pApProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr

            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If
            pApLayer = cApLayers.Create("HydroDEM", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("ExtWallPoly", True)
            ' AllowNull is set only on ExtWallPoly, the one optional input layer in this command.
            pApLayer.AllowNull = True
            cApLayers.Add(pApLayer, pApLayer.TagName)


            pApLayer = cApLayers.Create("FlowDirGrid", False)
            ' CanCreate yes marks FlowDirGrid as an output; OnClick later opens it by this tag
            ' name.
            pApLayer.CanCreate = ApLayer.ApLayerCreation.yes
            cApLayers.Add(pApLayer, pApLayer.TagName)


            '---get the layers
            Dim ss As String = m_caption
            ' Same configuration node and help file lookup as in the other command.
            Dim sConfigNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpfile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sHelpTopic As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            ' iUseCustForm is fixed at 0, so pApForm stays Nothing and iUseDescName stays 1 below.
            Dim iUseCustForm As Integer = 0

            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1

            Dim pApForm As ApForm = Nothing
            If iUseCustForm = 0 Then
                pApForm = Nothing
            Else
                pApForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' The result goes straight back to OnClick, where 1 stops silently and any higher
            ' value shows sMsg.
            FindLayersR = ApConfig.FindApLayers(cApLayers, sConfigNodeName, sMsg, ss, sHelpfile, sHelpTopic, iVerify, iUseCustForm, nCols,
                                                    iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pApForm, 1)

        Catch ex As Exception
            ' An exception becomes return code 2 together with a "FindLayers,-192" message, which
            ' OnClick then shows.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

    End Function


End Class
#End Region
