' Adds an ArcMap command that gathers a source feature class field, a target layer field and a
' summary operation from a dialog, then runs ArcHydroOp's ConsolidateAttributes. OnCreate keeps
' the hook, enables the command only under ArcMap and loads ArcHydroTools.xml once. OnClick shows
' FormConsolidateAttributes for the application and maps the checked option to an
' ApSummarizeOperation. It then finds the source and target layers by name in the focus map and
' calls ConsolidateAttributes while a cancelable progress dialog is shown. The result or the
' exception text is shown in a message box, and the form is disposed on every exit.
Imports System
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.esriSystem


Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ApConfigAHT
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp

'''-----------------------------------------------------------------------------
'''Description:     This command executes consolidate function
'''
''' TO RUN THE CODE:
'''--Make sure your sources (key) and targets (lookup values) are string fields or long fields.
'''------- if they are numbers and long fields you may have issues obtaning <null> values from them
'''--Make sure that all your field names have NO spaces (Target or Source)
'''--- if someone tries to edit the duplicates due to nulls, an error 91 was generated so I must make sure
'''--- that all my filenames have no spaces.
'''--- MAKE A BACKUP OF THE LAYER YOU ARE WORKING ON!
'''------------------------------------------------------------------------------
<Guid("1eee7774-460d-48fc-a0af-311b16d46268"), _
 ClassInterface(ClassInterfaceType.None), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdConsolidateAttributes")> _
 Public Class CmdConsolidateAttributes
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' Create mxcommand registry entry. 
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Shadows Sub RegisterFunction(ByVal registerType As Type)
        ' Called with this class's Type during COM registration; its GUID matches ClassId.
        ArcGISCategoryRegistration(registerType)
    End Sub
    ''' Unregister mxcommand registry entries.
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Shadows Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Escaped braces yield HKEY_CLASSES_ROOT\CLSID\{1eee7774-...}, the key that
        ' MxCommands.Register places in ArcMap's command category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
    Public Const ClassId As String = "1eee7774-460d-48fc-a0af-311b16d46268"
    Public Const InterfaceId As String = "bfcd91c8-4e5c-4014-b39a-7ad3f6439916"
    Public Const EventsId As String = "1c59c44f-7720-4962-92c2-68ac4fe88676"
    ''' <summary>
    ''' Filled only by OnCreate; OnClick uses it for ApConfig.init, the form and the focus map, so
    ''' it must be set before a click.
    ''' </summary>
    Dim m_application As IApplication

    Public Sub New()
        MyBase.New()

        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Consolidate Attributes"
            m_message = "Consolidate values in a numeric field"
            m_toolTip = "Consolidate Attributes"
            m_name = Me.GetType.Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            ' A Nothing hook skips all setup, leaving m_application Nothing.
            Me.m_application = hook
            If TypeOf hook Is IMxApplication Then
                ' Only ArcMap implements IMxApplication, so the command stays disabled in any
                ' other host.
                m_enabled = True
            Else
                m_enabled = False
            End If

            If m_enabled Then

                ' The XMLLoaded guard keeps the shared configuration from being loaded twice.
                If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")

            End If
        End If

    End Sub

    Public Overrides Sub OnClick()
        Dim frmtest As FormConsolidateAttributes = Nothing
        Dim pProgressDlg As IProgressDialog2 = Nothing
        Dim pSumOP As ApConfigAHT.ApSummarizeOperation
        Try
            ' This call passes only three arguments, unlike the five used in OnCreate, so any
            ' remaining parameters take the values ApConfig.init gives them when omitted.
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.init(m_application, "ArcHydroTools.xml", True)
            ' Masks ProgDebugLevel with debugLowLevel, so the message is logged only when that bit
            ' is set.
            If (ApConfigBasic.ProgDebugLevel And ApConfigBasic.debugLowLevel) = ApConfigBasic.debugLowLevel Then _
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"))

            frmtest = New FormConsolidateAttributes(m_application)
            ' Modal; every option and combo box below is read after the user closes the dialog.
            frmtest.ShowDialog()

            If frmtest Is Nothing Then
                Exit Sub
            End If
            If frmtest.bCancelled = True Then
                ' Disposing here and clearing the reference stops the Finally block from disposing
                ' the form a second time.
                frmtest.Dispose()
                frmtest = Nothing
                Exit Sub
            End If

            ' The checks are independent Ifs, so if several options were checked, the last checked
            ' one in this order wins; for example, optWeightAvg would override optSum.
            If frmtest.optSum.Checked Then
                pSumOP = ApSummarizeOperation.ApSum
            End If
            If frmtest.optMin.Checked Then
                pSumOP = ApSummarizeOperation.ApMin
            End If
            If frmtest.optMax.Checked Then
                pSumOP = ApSummarizeOperation.ApMax
            End If
            If frmtest.optCount.Checked Then
                pSumOP = ApSummarizeOperation.ApCount
            End If
            If frmtest.optAverage.Checked Then
                pSumOP = ApSummarizeOperation.ApAverage
            End If
            If frmtest.optMedian.Checked Then
                pSumOP = ApSummarizeOperation.ApMedian
            End If
            If frmtest.optMode.Checked Then
                pSumOP = ApSummarizeOperation.ApMode
            End If
            If frmtest.optStandardDeviation.Checked Then
                pSumOP = ApSummarizeOperation.ApStandardDeviation
            End If
            If frmtest.optWeightAvg.Checked Then
                pSumOP = ApSummarizeOperation.ApWeightedAverage
            End If
            Dim pLayers As New ApLayers()
            Dim bUseSelectedSet As Boolean = frmtest.chkUseSelected.Checked
            ' Layers are looked up in the focus map of the document from the stored hook.
            Dim pMap As IMap = DirectCast(m_application.Document, IMxDocument).FocusMap



            Dim pSourceFLayer As IFeatureLayer
            ' If this name lookup returns Nothing, reading FeatureClass on the next line throws,
            ' and the Catch block reports it.
            pSourceFLayer = approgmgr.pUtils.GetpLayerByName(pMap, frmtest.cboSourceFC.Text, False)
            Dim pSourceFClass As IFeatureClass = pSourceFLayer.FeatureClass

            Dim sSourceFieldName As String = frmtest.cboSourceField.Text

            Dim pTargetFLayer As IFeatureLayer
            ' The target goes to ConsolidateAttributes as a layer, while the source goes only as
            ' its feature class.
            pTargetFLayer = approgmgr.pUtils.GetpLayerByName(pMap, frmtest.cboTargetLayer.Text, False)

            Dim sTargetFieldName As String = frmtest.cboTargetField.Text
            ' The weighted-average field is read whichever option is checked and is passed on as
            ' given.
            Dim sWeightedAvgFieldName As String = frmtest.cboWeightedAvgField.Text


            'run the function with a progress bar 
            Dim pTrackCancel As ITrackCancel = New CancelTrackerClass
            Dim pProgressDialogFact As IProgressDialogFactory = New ProgressDialogFactoryClass()
            ' Created with the same tracker that ConsolidateAttributes receives, so Cancel in the
            ' dialog reaches the operation.
            pProgressDlg = pProgressDialogFact.Create(pTrackCancel, 0)
            pProgressDlg.Description = "Consolidating attributes..."
            pProgressDlg.Title = m_caption
            pProgressDlg.Animation = 0
            pProgressDlg.CancelEnabled = True
            Dim pRetGpMsg As IGPMessages = Nothing

            Dim sErr As String
            ' The call is not wrapped in its own Try/Finally, so if it throws, the Catch block
            ' below is what hides the progress dialog.
            ConsolidateAttributes(pMap, approgmgr, pSourceFClass, sSourceFieldName, pTargetFLayer, sTargetFieldName, sWeightedAvgFieldName, bUseSelectedSet, pSumOP, pTrackCancel, pRetGpMsg, sErr)
            pProgressDlg.HideDialog()
            pTrackCancel = Nothing
            ' A Nothing sErr compares equal to "" in Visual Basic, so it also yields the success
            ' message.
            If sErr <> "" Then
                MsgBox(sErr, , m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", , m_caption)
            End If
        Catch ex As Exception
            ' Hides the dialog when an exception arrives, since the HideDialog after
            ' ConsolidateAttributes is skipped in that case.
            If pProgressDlg IsNot Nothing Then pProgressDlg.HideDialog()
            MsgBox(ex.Message, , m_caption)
        Finally
            ' Here Finally disposes the form and drops its reference; it does not refresh
            ' the view.
            If frmtest IsNot Nothing Then frmtest.Dispose()
            frmtest = Nothing
        End Try
    End Sub

End Class
