' Delineates subwatersheds for a batch of points from flow direction and stream grids as an ArcMap
' command. OnCreate and OnClick load the ArcHydroTools.xml configuration when needed, and OnClick
' checks the Spatial Analyst license. FindLayersR declares the FlowDirGrid, StreamGrid and
' BatchPoint inputs and the Subwatershed and SubwatershedPoint outputs and resolves them through
' ApConfig.FindApLayers with its default form. On success OnClick reads the snap tolerance in
' cells from the "BatchSubWatershedDelineation" configuration, shows a wait cursor and a
' cancellable progress dialog, runs ArcHydroOp.DelineateSubWatershedBatch, then refreshes the view
' and reports. The mouse cursor field lives only for the duration of one click.
Imports System
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.PRIREFEN.ApFramework
''' <summary>
''' COM-visible command class; the constants below give its COM identity and the ProgId its
''' registered name.
''' </summary>
<ComClass(CmdBatchSubWshDelineation.ClassId, CmdBatchSubWshDelineation.InterfaceId, CmdBatchSubWshDelineation.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdBatchSubWshDelineation")> _
Public Class CmdBatchSubWshDelineation
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "fd21f68d-c57d-4092-950e-8575fd420dff"
    Public Const InterfaceId As String = "b437f00e-5a07-402e-af6e-721d00668611"
    Public Const EventsId As String = "5ba0f9bd-7b86-4335-b38d-5532bf40d4d7"
#End Region

    Private m_application As IApplication
    ''' <summary>
    ''' Created only in OnClick's success branch to show the wait cursor; OnClick's Finally sets it
    ''' back to Nothing.
    ''' </summary>
    Private m_mousecursor As IMouseCursor


    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction()> _
    <ComVisible(False)> Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Literal braces around the GUID form the CLSID key that MxCommands registers in the
        ' ArcMap commands category; unregistration below removes the same key.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' The caption set here also titles the progress dialog and the result message boxes; a failure
    ''' is only traced.
    ''' </summary>
    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"  'localizable text 
            m_caption = "Batch Subwatershed Delineation"  'localizable text 
            m_message = "Batch Subwatershed Delineation"  'localizable text
            m_toolTip = "Batch Subwatershed Delineation" 'localizable text
            m_name = Me.GetType.Name

        Catch ex As System.Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

        '
        ' Refer to the ESRI.ArcGIS.ADF.BaseClasses.BaseCommand documentation for
        '   further information.
        '
    End Sub

    ''' <summary>
    ''' A Nothing hook returns early; only an ArcMap host is enabled, and only then is the
    ''' configuration loaded.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then
            Return
        End If

        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf (hook) Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
        If m_enabled Then
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If
    End Sub

#Region ":::Runs on the UI thread"
    ''' <summary>
    ''' Dispatches on FindLayersR's code: 1 exits silently, 0 runs the delineation, anything else
    ''' shows sExtMsg.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim sMsg As String
        Try

            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' Logs only when bit 2 of the debug level is set, e.g. level 2 or 3 but not 1.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString + " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"))
            End If

            Dim snapDistance As Double
            Dim sDistance As String
            Dim sExtMsg As String = ""
            ' A non-empty sMsg means the license check failed, so nothing else runs.
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            Dim iRet As Integer
            Dim ipApLayers As New ApLayers

            iRet = FindLayersR(ipApLayers, sExtMsg)
            Select Case iRet
                Case 1    'Cancelled
                    Exit Sub

                Case 0    'everything found
                    ' Reads the snap tolerance, measured in grid cells, from the tool's
                    ' configuration node.
                    sDistance = ApConfigWork.apProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "BatchSubWatershedDelineation", "SnapToleranceNumCells")
                    ' An empty value falls back to 6, and so does a non-numeric value such as
                    ' "abc", while "4" is kept and then converted to 4.0.
                    sDistance = IIf(sDistance = "", 6, sDistance)
                    sDistance = IIf(IsNumeric(sDistance), sDistance, 6)
                    sDistance = ApConfigAHT.ParseNumberWithRegionalSettingsDelimiter(sDistance)
                    snapDistance = CDbl(sDistance)
                    m_mousecursor = New MouseCursor
                    'set the cursor to a watch cursor
                    m_mousecursor.SetCursor(2)
                    ' The cancel tracker is shared by the progress dialog and the delineation so
                    ' the Cancel button reaches the batch run.
                    Dim pTrackCancel As ITrackCancel = New CancelTracker
                    Dim pProgressDlgFact As IProgressDialogFactory = New ProgressDialogFactory
                    Dim pStepProgressor As IStepProgressor = pProgressDlgFact.Create(pTrackCancel, 0)
                    Dim pProgressDlg As IProgressDialog2 = pStepProgressor
                    pProgressDlg.Description = "Generating subwatershed(s)..."
                    pProgressDlg.Title = m_caption
                    pProgressDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
                    pProgressDlg.CancelEnabled = True
                    Dim pMsg As IGPMessages = Nothing
                    Try
                        ' The current debug level is passed straight through, and messages come
                        ' back in sMsg; the Finally hides the dialog even when the call throws.
                        ArcHydroOp.DelineateSubWatershedBatch(ipApLayers, snapDistance, ApConfigBasic.ProgDebugLevel, pTrackCancel, pMsg, sMsg)
                    Finally
                        pProgressDlg.HideDialog()
                    End Try
                    pTrackCancel = Nothing

                    ApConfigWork.apProgMgr.pMxDoc.ActiveView.Refresh()
                    ' Any message from the run is shown in place of the success text.
                    If sMsg <> "" Then
                        MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                    Else
                        MsgBox("Batch " & "Watershed Delineation successfully completed.", MsgBoxStyle.OkOnly, m_caption)
                    End If
                ' Covers return code 2 from an exception and any other non-zero code from
                ' FindApLayers.
                Case Else
                    ApConfigG.ShowMessage(sExtMsg)
            End Select

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, m_caption)
        Finally
            ' Runs on every exit, including the early Exit Sub paths, so the cursor reference
            ' never outlives the click.
            m_mousecursor = Nothing
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Declares the two required grids, the BatchPoint input and two output feature layers, then
    ''' lets ApConfig.FindApLayers resolve them. Returns 0 when resolved, 2 on exception, and
    ''' otherwise whatever FindApLayers returns, including its cancel code.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim iRet As Integer = 0
        Dim pApLayer As ApLayer
        Dim pApField As ApField
        Dim pApProgMgr As ApProgworkMgr
        Dim iUseCustForm As Integer = 0

        Try
            pApProgMgr = ApConfigWork.apProgMgr
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If
            pApLayer = cApLayers.Create("FlowDirGrid", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("StreamGrid", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' Here only BATCHDONE must exist on BatchPoint; SNAPON, NAME and DESCRIPTION may fall
            ' back to defaults, unlike the global batch command where all four must exist.
            pApLayer = cApLayers.Create("BatchPoint", True)
            With pApLayer.Fields
                pApField = .Create("BATCHDONE", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("SNAPON", ApField.ApFieldMustExist.afeHasDefault)
                .Add(pApField, pApField.TagName)

                pApField = .Create("NAME", ApField.ApFieldMustExist.afeHasDefault)
                .Add(pApField, pApField.TagName)

                pApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.afeHasDefault)
                .Add(pApField, pApField.TagName)

            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' Subwatershed uses eEnterLayerName while SubwatershedPoint below uses eCreateCopy, so
            ' the two outputs are set up differently.
            pApLayer = cApLayers.Create("Subwatershed", False, ApLayer.ApLayerType.eFeatureLayer, ApLayer.ApLayerCreation.eEnterLayerName)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)
                pApField = .Create("NAME", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)
                pApField = .Create("gridcode", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("SubwatershedPoint", False, ApLayer.ApLayerType.eFeatureLayer, ApLayer.ApLayerCreation.eCreateCopy)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)
                pApField = .Create("NAME", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' Same form layout values as the global batch command: one column, a 5-unit gap,
            ' minimum widths of 100 and 60, and a 0.8 character-to-width factor.
            Dim sCaption As String = Me.m_caption
            Dim sConfigNode As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sTitle As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim pForm As ApForm = Nothing
            ' iUseCustForm is fixed at 0, so pForm is always Nothing. Cancellation therefore shows
            ' only in the value FindApLayers returns.
            If iUseCustForm = 0 Then
                pForm = Nothing
            Else
                pForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If
            ' The result is returned unchanged and drives OnClick's Select Case.
            iRet = ApConfig.FindApLayers(cApLayers, sConfigNode, sMsg, sCaption, sHelpFile, sTitle, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pForm, 1)

        Catch ex As Exception
            ' Exceptions become code 2 with a "FindLayers,-192 " prefix, shown by OnClick's Case
            ' Else.
            iRet = 2
            sMsg = ("FindLayers,-192 " & ex.Message)
        End Try
        Return iRet
    End Function

End Class
