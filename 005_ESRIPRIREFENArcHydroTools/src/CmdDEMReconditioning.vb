Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ApHydro = ESRI.PRIREFEN.ApHydro
Imports ApConfig = ESRI.PRIREFEN.ApFramework.ApConfig
Imports ArcHydroOp = ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ArcHydroHelper = ESRI.PRIREFEN.ApHydro.ArcHydroHelper
Imports WT = ESRI.PRIREFEN.WshpTools.WshpToolsOp
Imports WTHelper = ESRI.PRIREFEN.WshpTools.WshpToolsHelper
Imports ApFx = ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SystemUI
'''<summary>
'''DEMReconditioning command class
'''</summary>

<ComClass(CmdDEMReconditioning.ClassId, CmdDEMReconditioning.InterfaceId, CmdDEMReconditioning.EventsId), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdDEMReconditioning")> _
Public Class CmdDEMReconditioning
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs feed the ComClass attribute and make up the command's COM identity;
    ''' changing any of them makes it a different COM class that must be registered again.
    ''' </summary>
    Public Const ClassId As String = "87716114-641c-415c-a965-0e222c3bfd67"
    Public Const InterfaceId As String = "a26c5c1d-2a6c-4c51-8201-6fbc6cfacc17"
    Public Const EventsId As String = "e4881531-3356-4cbf-8d56-151575b5a32b"
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, and through ArcGISCategoryRegistration also
    ''' lists the class among ArcMap commands.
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

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces in String.Format, so for this class the key
        ' becomes HKEY_CLASSES_ROOT\CLSID\{87716114-641c-415c-a965-0e222c3bfd67}.
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(sKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(sKey)
    End Sub
#End Region
    ''' <summary>
    ''' Set only in OnCreate; it stays Nothing when the hook is Nothing, and OnClick passes it to
    ''' the configuration init as it is.
    ''' </summary>
    Private m_application As IApplication
    Public Sub New()

        MyBase.New()

        Try
            ' The category comes from the assembly's own name, so renaming the assembly moves the
            ' command to another category.
            MyBase.m_category = Me.GetType.Assembly.GetName.Name 'localizable text 
            MyBase.m_caption = "DEM Reconditioning" 'localizable text 
            MyBase.m_message = "Impose drainage pattern in a DEM using AGREE method" 'localizable text 
            MyBase.m_toolTip = "DEM Reconditioning (AGREE)" 'localizable text 
            MyBase.m_name = Me.GetType.Name

        Catch ex As Exception
            ' A failure while setting captions is only traced, so construction still succeeds with
            ' whatever properties were already set.
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' With no hook the method returns before m_application or m_enabled is touched.
        If hook Is Nothing Then Exit Sub
        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If

        ' XMLLoaded guards init, so a configuration already loaded for ArcHydroTools.xml by
        ' another command is not initialized again.
        If m_enabled Then
            'initialize the configuration
            If ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If


    End Sub

    Public Overrides Sub OnClick()
        Try

            ' The same guard runs again on click, so the configuration exists even if OnCreate
            ' returned early without initializing it.
            If ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApHydro.ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' ProgDebugLevel is tested as a bit mask: level 3 gives 3 And 2 = 2 and logs, while
            ' level 5 gives 0 and does not.
            If (ApFx.ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApHydro.ApConfig.Write2Log(Me.GetType().ToString + " first time chking XMLFILE is loaded=" & ApHydro.ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
            'check license
            Dim sError As String = Nothing
            ' The license check reports through sError; any non-empty text stops the command
            ' before a form is shown.
            Call ApHydro.RasterHelper.CheckSpatialAnalystLicense(sError)

            If sError <> "" Then
                MsgBox(sError, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            Dim sMsgXML As String = ""
            Dim pLayers As New ApFx.ApLayers
            Dim iret As Integer

            Dim smoothStreamBuffer As Double
            Dim sharpDrop As Double
            Dim smoothDrop As Double

            ' FindLayersR returns 0 to continue, 1 when the form was cancelled, and 2 when it
            ' caught an exception, with the text in sMsgXML.
            iret = FindLayersR(pLayers, smoothStreamBuffer, sharpDrop, smoothDrop, sMsgXML)

            If iret <> 0 Then
                ' Cancellation exits without a message; every other non-zero code shows sMsgXML.
                If iret = 1 Then Exit Sub 'break the function
                ApFx.ApConfigG.ShowMessage(sMsgXML, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.None, System.Windows.Forms.MessageBoxDefaultButton.Button1, CType(0, System.Windows.Forms.MessageBoxOptions), False, -1)
                Exit Sub
            End If


            ' The same tracker is handed to the progress dialog and to DEMReconditioningGP, so the
            ' dialog's cancel button reaches the geoprocessing run.
            Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = New ESRI.ArcGIS.Display.CancelTracker
            Dim pProgressDlg As ESRI.ArcGIS.Framework.IProgressDialog2
            Dim pProgressDlgFact As ESRI.ArcGIS.Framework.IProgressDialogFactory

            pProgressDlgFact = New ESRI.ArcGIS.Framework.ProgressDialogFactory
            pProgressDlg = CType(pProgressDlgFact.Create(pTrackCancel, 0), ESRI.ArcGIS.Framework.IProgressDialog2)
            pProgressDlg.Description = "Reconditioning DEM..."
            pProgressDlg.Title = m_caption
            pProgressDlg.Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral
            pProgressDlg.CancelEnabled = True

            Dim bUseManning As Boolean = False
            Try
                If InStr(UCase(pLayers.GetApLayerByTagName("RawDEM").FullDataPathFC), ".GDB") > 0 Then
                    ArcHydroOp.DEMReconditioningGP(pLayers, smoothStreamBuffer, sharpDrop, smoothDrop, False, bUseManning, pTrackCancel, Nothing, sError)
                Else
                    Call ArcHydroOp.DEMReconditioningGP(pLayers, smoothStreamBuffer, sharpDrop, smoothDrop, False, bUseManning, pTrackCancel, Nothing, sError)
                End If
            Finally
                ' HideDialog sits in Finally, so the dialog closes even when DEMReconditioningGP
                ' throws; the exception then reaches the outer handler.
                pProgressDlg.HideDialog()
            End Try
            pTrackCancel = Nothing

            ' The operation reports failure through sError, so the map is changed only when sError
            ' stayed empty.
            If sError <> "" Then
                MsgBox(sError, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            'add the layer to map
            Dim pApLayer As ApFx.ApLayer = pLayers.GetApLayerByTagName("AgreeDEM")
            ' The result raster is opened from the path stored on the AgreeDEM layer entry, so
            ' this tag must match the one created in FindLayersR.
            Dim pRds As IRasterDataset = New GPUtilitiesClass().OpenRasterDatasetFromString(pApLayer.FullDataPathFC)
            ApHydro.ApConfig.AddRasterDatasetToMap(ApFx.ApConfigWork.pApp, pRds, pApLayer.Name, False, False)

            'apply the layer's symbology
            Call ApConfigAHT.ApplySymbology(ApFx.ApConfigWork.apProgMgr, pApLayer, True)


            ' Reached only after the raster is added and the symbology is applied without an
            ' exception.
            MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)


        Catch ex As Exception
            ' Any exception above, from the layer lookup, the raster open or the map add, ends
            ' here and shows only ex.Message.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the layer collection and the three parameters through ByRef arguments; OnClick uses
    ''' them only when the return value is 0.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApFx.ApLayers, ByRef streamBuffer As Double, ByRef sharpDrop As Double, ByRef smoothdrop As Double, ByRef sMsg As String) As Integer
        Dim iret As Integer = 0

        Dim pApLayer As ApFx.ApLayer
        Dim iUseCustForm As Integer = 1 '0- create a modeless form; 1-create a modal form
        Dim AHFormDEMReconditioning As FormDEMReconditioning

        Try
            Dim pProgMgr As ApFx.ApProgworkMgr = ApFx.ApConfigWork.apProgMgr

            If cApLayers Is Nothing Then cApLayers = New ApFx.ApLayers

            ' OnClick uses these tag names as keys with GetApLayerByTagName, so renaming RawDEM or
            ' AgreeDEM here alone breaks its lookups.
            pApLayer = cApLayers.Create("RawDEM", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            pApLayer = cApLayers.Create("AgreeStream", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' AgreeDEM is the only entry created with False and given AllowROverride; OnClick
            ' opens it as the result.
            pApLayer = cApLayers.Create("AgreeDEM", False)
            pApLayer.CanCreate = ApFx.ApLayer.ApLayerCreation.AllowROverride
            cApLayers.Add(pApLayer, pApLayer.TagName)

            Dim sTitle As String = m_caption
            Dim sConfigNode As String = ApFx.ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApHydro.ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim iUseDescName As Integer = 1
            Dim pForm As ApFx.ApForm = Nothing
            ' With iUseCustForm fixed at 1, pForm is always a FormDEMReconditioning and the form is
            ' modal. bCancelled below is read without a Nothing check.
            If iUseCustForm = 0 Then
                pForm = Nothing
            Else
                pForm = New FormDEMReconditioning
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' FindApLayers fills cApLayers through the configuration node and the form and writes
            ' any message to sMsg; its return value stands unless the form reports cancellation.
            iret = ApHydro.ApConfig.FindApLayers(cApLayers, sConfigNode, sMsg, sTitle, sHelpFile, m_caption, 1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, pForm, 1)
            ' Cancellation replaces whatever FindApLayers returned with 1, which OnClick treats as
            ' a silent exit.
            If pForm.bCancelled Then 'user cancelled
                iret = 1
                Exit Try
            End If

            AHFormDEMReconditioning = CType(pForm, FormDEMReconditioning)
            ' The stream buffer is set only when its text is numeric; otherwise it keeps the
            ' caller's value, 0 from OnClick. The two drop values are converted without that test,
            ' so text such as abc throws and becomes return code 2.
            If IsNumeric(AHFormDEMReconditioning.txtStreamBuffer.Text) = True Then streamBuffer = CDbl(AHFormDEMReconditioning.txtStreamBuffer.Text)
            sharpDrop = CDbl(AHFormDEMReconditioning.txtSharpDrop.Text)
            smoothdrop = CDbl(AHFormDEMReconditioning.txtSmoothDrop.Text)

        Catch ex As Exception
            iret = 2
            ' This text reaches the user through OnClick's ShowMessage call.
            sMsg = "FindLayers,-192 " & ex.Message
        Finally
            AHFormDEMReconditioning = Nothing
        End Try


        Return iret
    End Function


End Class
