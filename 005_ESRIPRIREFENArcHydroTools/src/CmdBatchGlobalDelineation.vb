' Runs global watershed delineation for a batch of points as an ArcMap command. OnCreate enables
' the command only under ArcMap and loads the ArcHydroTools.xml configuration if it is not yet
' loaded. OnClick repeats that load, checks the Spatial Analyst license, and calls FindLayersR to
' declare the needed input and output layers and let the user resolve them and a data path on the
' batch form. The chosen data path is stored as the "GlobalPointDelineation" "DataPath" function
' parameter before ArcHydroOp.DelineateGlobalWatershedBatch runs behind a cancellable progress
' dialog. Afterwards the map view is refreshed and the merged result messages are shown.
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
''' COM-visible command class; the three constants below give its COM identity, and the ProgId lets
''' ArcMap create it by name.
''' </summary>
<ComClass(CmdBatchGlobalDelineation.ClassId, CmdBatchGlobalDelineation.InterfaceId, CmdBatchGlobalDelineation.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdBatchGlobalDelineation")> _
Public Class CmdBatchGlobalDelineation
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "955501a1-f575-4dab-81ae-75c1765d28a8"
    Public Const InterfaceId As String = "65459a44-ebeb-419a-a8f0-66a2327cb3b8"
    Public Const EventsId As String = "9ef2c179-5db6-42db-8c7e-01aff9c5d855"
#End Region

    ''' <summary>
    ''' Set from the hook in OnCreate and passed to ApConfig.init there and in OnClick; stays
    ''' Nothing if OnCreate received a Nothing hook.
    ''' </summary>
    Private m_application As IApplication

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
        ' The doubled braces emit literal braces, so the key reads HKEY_CLASSES_ROOT\CLSID\{guid},
        ' which MxCommands files under the ArcMap commands component category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub
    ''' <summary>
    ''' Mirror of registration: removes the same CLSID key from the ArcMap commands category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' The caption set here also titles the progress dialog and every message box in OnClick. An
    ''' exception is only traced, so the object is still constructed.
    ''' </summary>
    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"  'localizable text 
            m_caption = "Batch Global Watershed Delineation"  'localizable text 
            m_message = "Batch Global Watershed Delineation"  'localizable text
            m_toolTip = "Batch Global Watershed Delineation" 'localizable text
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
    ''' A Nothing hook returns before m_application or m_enabled is touched.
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
        ' The configuration is loaded only for an enabled (ArcMap) host, so other hosts never
        ' initialize ApConfig here.
        If m_enabled Then
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If
    End Sub

#Region ":::Runs on the UI thread"

    ''' <summary>
    ''' Steps run in order: config load, license check, layer and path selection, storing the path,
    ''' delineation, refresh, report; any failure before delineation ends the click early.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim sRetMsg As String
        Dim sMsg As String
        Dim iDebug As Integer
        Try
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' Bit test on the debug level: a level of 3 (binary 11) And 2 gives 2 and logs, while
            ' a level of 1 gives 0 and does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString + " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"))
            End If

            ' A non-empty sMsg after the license check means the tool cannot run, so the click
            ' ends before any layer is resolved.
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If
            Dim sExtMsg As String = ""
            Dim iInRet As Integer
            Dim dataPath As String
            Dim ipApLayers As New ApLayers
            ' FindLayersR returns 0 when layers are resolved, 1 when the form was cancelled (exit
            ' silently), and 2 on exception; any non-zero value other than 1 shows sExtMsg.
            iInRet = FindLayersR(ipApLayers, dataPath, sExtMsg)
            If iInRet = 1 Then 'cancelled
                Exit Sub
            ElseIf iInRet <> 0 Then 'failed
                ApConfigG.ShowMessage(sExtMsg)
                Exit Sub
            End If
            'Setting datapath
            ApConfigWork.pApProgMgr.SetFunctionParam(ApConfigWork.pApProgMgr.ConfigNodeName, "GlobalPointDelineation", "DataPath", dataPath)
            ' The same cancel tracker is handed to both the progress dialog and the delineation,
            ' so the dialog's Cancel button can reach the batch run.
            Dim pTrackCancel As ITrackCancel = New CancelTracker
            Dim pProgressDlgFact As IProgressDialogFactory = New ProgressDialogFactory
            Dim pStepProgressor As IStepProgressor = pProgressDlgFact.Create(pTrackCancel, 0)
            Dim pProgressDlg As IProgressDialog2 = pStepProgressor
            pProgressDlg.Description = "Generating global watershed(s) in batch mode..."
            pProgressDlg.Title = m_caption
            pProgressDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgressDlg.CancelEnabled = True
            Dim pMsg As IGPMessages = Nothing
            Try
                ' sRetMsg receives the operation's returned text and sMsg its detail messages; the
                ' Finally hides the dialog even when this throws, and the outer Catch then reports
                ' the exception.
                sRetMsg = ArcHydroOp.DelineateGlobalWatershedBatch(ipApLayers, ApConfigWork.pApProgMgr.ConfigNodeName, False, iDebug, pTrackCancel, pMsg, sMsg, ApConfigWork.pApProgMgr.pMap)
            Finally
                pProgressDlg.HideDialog()
            End Try
            pTrackCancel = Nothing

            ' Refresh so the features written by the batch run appear in the map.
            ApConfigWork.apProgMgr.pMxDoc.ActiveView.Refresh()
            ' Merges the two messages: "A" and "B" become "A" plus a line break and "B", an empty
            ' sRetMsg with "B" becomes "B", and when both are empty the fixed caption message
            ' below is used.
            If sRetMsg <> "" Then
                If sMsg <> "" Then
                    sRetMsg += vbCrLf + sMsg
                End If
            Else
                If sMsg <> "" Then
                    sRetMsg = sMsg
                End If
            End If
            If sRetMsg <> "" Then
                MsgBox(sRetMsg, MsgBoxStyle.OkOnly, m_caption)
            Else
                MsgBox(m_caption & " completed with errors.", MsgBoxStyle.OkOnly, m_caption)
            End If
        Catch ex As Exception
            ' Any exception from configuration, license check, layer resolution or delineation
            ' ends here as a critical message box.
            MsgBox(ex.Message, MsgBoxStyle.Critical, m_caption)
        End Try


    End Sub
#End Region


    ''' <summary>
    ''' Declares the layers the batch needs: four inputs created with True (BatchPoint, CUJunction,
    ''' CUEdge, CUPolygon) and two outputs created with False and eCreateAppend, then lets
    ''' ApConfig.FindApLayers resolve them through the batch form. cApLayers is created if Nothing,
    ''' and dataPath is both pre-filled into and read back from the form.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef dataPath As String, ByRef sMsg As String) As Integer
        Dim iRet As Integer = 0
        Dim pApLayer As ApLayer
        Dim pApField As ApField
        Dim pApProgMgr As ApProgworkMgr

        Dim iUseCustForm As Integer = 1
        Dim frmBatch As FormBatchGlobalWatershedDelineation

        Try
            pApProgMgr = ApConfigWork.apProgMgr
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If
            ' BatchPoint must carry all four fields NAME, DESCRIPTION, SNAPON and BATCHDONE; each
            ' field and layer is added keyed by its TagName.
            pApLayer = cApLayers.Create("BatchPoint", True)
            With pApLayer.Fields
                pApField = .Create("NAME", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)
                pApField = .Create("SNAPON", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)
                pApField = .Create("BATCHDONE", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("CUJunction", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("CUEdge", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("CUPolygon", True)
            With pApLayer.Fields
                ' On CUPolygon, NAME is created with afeHasDefault rather than afeMustExist.
                pApField = .Create("NAME", ApField.ApFieldMustExist.afeHasDefault)

                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("GlobalWatershed", False, ApLayer.ApLayerType.eFeatureLayer, ApLayer.ApLayerCreation.eCreateAppend)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)

                ' NAME, DESCRIPTION, GLOBALWSHD and RELATEDOIDS are given an explicit string field
                ' type, while HYDROID and DRAINID use Create's default.
                pApField = .Create("NAME", ApField.ApFieldMustExist.afeMustExist, esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.afeMustExist, esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
                pApField = .Create("GLOBALWSHD", ApField.ApFieldMustExist.afeMustExist, esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
                pApField = .Create("RELATEDOIDS", ApField.ApFieldMustExist.afeMustExist, esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("GlobalWatershedPoint", False, ApLayer.ApLayerType.eFeatureLayer, ApLayer.ApLayerCreation.eCreateAppend)
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DRAINID", ApField.ApFieldMustExist.afeMustExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("NAME", ApField.ApFieldMustExist.afeMustExist, esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.afeMustExist, esriFieldType.esriFieldTypeString)
                .Add(pApField, pApField.TagName)
            End With
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' Layout values for the layer form: one column, a 5-unit gap, minimum input and label
            ' widths of 100 and 60, and a 0.8 character-to-width factor.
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
            ' iUseCustForm is fixed at 1, so this branch always builds the batch form. pForm is
            ' therefore never Nothing when bCancelled is read after FindApLayers.
            If iUseCustForm = 0 Then
                pForm = Nothing
            Else
                pForm = New FormBatchGlobalWatershedDelineation
                frmBatch = CType(pForm, FormBatchGlobalWatershedDelineation)
                ' Pre-fills the path box with the stored "GlobalPointDelineation" "DataPath"
                ' parameter, which OnClick writes back after a successful selection, so the last
                ' path is offered again.
                dataPath = pApProgMgr.GetFunctionParam(sConfigNode, "GlobalPointDelineation", "DataPath")
                frmBatch.txtDatapath.Text = dataPath
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If
            ' iUseCustForm is passed in the user-form argument position, and pForm is the batch
            ' form built above.
            iRet = ApConfig.FindApLayers(cApLayers, sConfigNode, sMsg, sCaption, sHelpFile, sTitle, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pForm, 1)
            ' Cancellation is read from the form's flag instead of iRet; returning 1 makes OnClick
            ' exit without a message.
            If pForm.bCancelled Then
                iRet = 1
                Exit Try
            End If
            frmBatch = CType(pForm, FormBatchGlobalWatershedDelineation)
            ' The path the user left in the text box is returned through dataPath only on the
            ' non-cancelled path.
            dataPath = frmBatch.txtDatapath.Text

        Catch ex As Exception
            ' Any exception becomes return code 2 with the message prefixed by "FindLayers,-192 ",
            ' which OnClick shows.
            iRet = 2
            sMsg = ("FindLayers,-192 " & ex.Message)
        Finally
            ' Clears the local form reference on every exit path.
            frmBatch = Nothing
        End Try
        Return iRet
    End Function

End Class
