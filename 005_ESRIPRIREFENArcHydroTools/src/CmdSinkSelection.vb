' Adds an ArcMap command that lets the user choose the DerangedPoly layer and set sink thresholds
' on a modal form, then runs sink selection on that layer. The COM registration hooks list the
' class in the ArcMap commands category so the application can create it. OnCreate stores the
' hosting application and enables the command only inside ArcMap. OnClick checks the framework,
' the configuration and the document, then calls FindLayersR to get the layer set, four thresholds
' and an overwrite flag, and passes them to ArcHydroOp.SinkSelection under a cancellable progress
' dialog. A non-empty message from that call is shown in place of the success message.
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports System.Diagnostics
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.WshpTools
Imports ApConfig = ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.SpatialAnalyst


<Guid("e27f3d4c-ce82-4696-bcf7-704ea307d8a9"), ClassInterface(ClassInterfaceType.None), ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdSinkSelection")> _
Public Class CmdSinkSelection
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Builds the registry path of the class's CLSID entry; the doubled braces in the format
        ' string produce literal braces around the GUID.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Registering under MxCommands puts the command in the ArcMap commands category, where
        ' ArcMap can find and create it.
        MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub

#End Region
#End Region

    Public Const ClassId As String = "e27f3d4c-ce82-4696-bcf7-704ea307d8a9" 'Change this GUID to something unique to your class
    Public Const InterfaceId As String = "a550d6ea-0316-4775-8b88-e425c40e4ccd" 'Change this GUID to something unique to your class interface
    Public Const EventsId As String = "be6c74f9-ba21-4602-83a6-6503abe9b4f0" 'Change this GUID to something unique to your class events interface


    ''' <summary>
    ''' Set in OnCreate and later passed to the framework and document checks in OnClick; it stays
    ''' Nothing if OnCreate received a Nothing hook.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        MyBase.New()

        Try
            m_category = "Arc Hydro Tools" '<=== localizable text
            m_caption = "Sink Selection" '<== MUST BE LOCALIZED
            m_message = Me.GetType.ToString
            m_toolTip = Me.GetType.ToString
            m_name = Me.GetType.Name '<== unique name
        Catch ex As System.Exception
            Trace.WriteLine(ex.Message)
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As [Object])
        If hook Is Nothing Then
            Return
        End If
        ' CType throws unless the hook is an IApplication; the check below then enables the
        ' command only when the host is ArcMap.
        m_application = CType(hook, IApplication)
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
    End Sub

    Public Overrides Sub OnClick()
        If Not ApConfig.ApFrameworkLoaded(Me.m_application, False, Me.GetType.ToString) Then
            Return
        End If
        ' Configuration is loaded on the first click only; later clicks find it already loaded and
        ' skip this step.
        If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
            ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel)
        End If
        If Not apProgMgr.pUtils.IsDocumentSaved(Me.m_application, "", m_caption, False) Then
            Return
        End If

        ' Only bit 2 of the debug level turns this log line on: a level of 3 writes it, a level of
        ' 1 does not.
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"))
        End If

        Dim pApLayers As ApLayers
        Dim minDepth, minArea, minVolume, minDA As Double
        Dim overwrite As Boolean
        Dim sErrMsg As String = ""

        ' Code 0 continues, 1 is a cancelled form and returns without a message, and any other
        ' code (2 from an exception, or a failure code from FindApLayers) shows sErrMsg before
        ' returning.
        Select Case FindLayersR(pApLayers, minDepth, minArea, minVolume, minDA, overwrite, sErrMsg)
            Case 0
            Case 1
                Return
            Case Else
                ApConfigG.ShowMessage(sErrMsg, "")
                Return
        End Select

        'Sink selection
        '************************
        Dim pTrackCancel As ITrackCancel
        Dim pProgDialog2 As IProgressDialog2
        Dim sMsg As String
        Dim pProgDlgF As IProgressDialogFactory

        ' The same cancel tracker goes to the progress dialog and to SinkSelection, so pressing
        ' Cancel in the dialog reaches the running operation.
        pTrackCancel = New CancelTracker
        pProgDlgF = New ProgressDialogFactory
        pProgDialog2 = pProgDlgF.Create(pTrackCancel, 0)

        With pProgDialog2
            .Description = "Selecting sinks..."
            .Title = m_caption
            .Animation = esriProgressAnimationTypes.esriProgressSpiral
            .CancelEnabled = True
        End With

        ' The Finally hides the dialog even if SinkSelection throws; the exception itself is not
        ' caught in OnClick.
        Try
            ' Problems come back through sMsg, and an empty sMsg is taken as success by the check
            ' below.
            ArcHydroOp.SinkSelection(pApLayers, overwrite, 0, minDepth, minArea, minVolume, minDA, pTrackCancel, Nothing, sMsg)
        Finally
            pProgDialog2.HideDialog()
        End Try
        pTrackCancel = Nothing

        '' show results
        If sMsg <> "" Then
            MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
            Return
        End If
        MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)

    End Sub
    ''' <summary>
    ''' Requests the DerangedPoly layer and its fields from FindApLayers, which runs with the sink
    ''' form, and then reads the thresholds from that form. Returns 0 on success, 1 if the form was
    ''' cancelled, 2 with sMsg set on any exception, or otherwise the code from FindApLayers. All
    ''' outputs are ByRef, so OnClick gets the layer set and the values from a single call.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApFramework.ApLayers, ByRef minDepth As Double, ByRef minArea As Double, ByRef minVolume As Double, ByRef minDA As Double, ByRef overwrite As Boolean, ByRef sMsg As String) As Integer

        Dim iResult As Integer = 0
        Dim apLayer As ApFramework.ApLayer
        Dim apField As ApFramework.ApField
        ' iUseCustForm is fixed at 1, so pForm is always a modal FormSinkSelection. The cast at
        ' theform = pForm relies on that.
        Dim iUseCustForm As Integer = 1
        Dim theform As FormSinkSelection
        Dim txtValue As String

        Try

            With ApConfigWork.apProgMgr
                ' A layer set passed in is reused; OnClick passes an unassigned variable, so a new
                ' set is created each time.
                If cApLayers Is Nothing Then cApLayers = New ApFramework.ApLayers
                apLayer = cApLayers.Create("DerangedPoly", True)
                With apLayer.Fields
                    ' ISSINK is requested as an integer field to be added if it is missing; the
                    ' four fill and drainage fields below are only optional.
                    apField = .Create("ISSINK", ApFramework.ApField.ApFieldMustExist.ftAdd, esriFieldType.esriFieldTypeInteger)
                    .Add(apField, apField.TagName)
                    apField = .Create("FILLDEPTH", ApFramework.ApField.ApFieldMustExist.ftOptional, esriFieldType.esriFieldTypeDouble)
                    .Add(apField, apField.TagName)
                    apField = .Create("FILLAREA", ApFramework.ApField.ApFieldMustExist.ftOptional, esriFieldType.esriFieldTypeDouble)
                    .Add(apField, apField.TagName)
                    apField = .Create("FILLVOLUME", ApFramework.ApField.ApFieldMustExist.ftOptional, esriFieldType.esriFieldTypeDouble)
                    .Add(apField, apField.TagName)
                    apField = .Create("DRAINAREA", ApFramework.ApField.ApFieldMustExist.ftOptional, esriFieldType.esriFieldTypeDouble)
                    .Add(apField, apField.TagName)
                End With
                cApLayers.Add(apLayer, apLayer.TagName)

                Dim sConfigName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
                Dim sHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
                Dim iUseDescName As Integer = 1
                Dim pForm As ApFramework.ApForm = Nothing
                If iUseCustForm = 0 Then
                    pForm = Nothing
                Else
                    pForm = New FormSinkSelection
                    If iUseCustForm = 1 Then
                        iUseDescName = 1
                    Else
                        iUseDescName = 0
                    End If
                End If
                ' FindApLayers gets the layer request and the form, and fills cApLayers and sMsg;
                ' the numeric layout arguments are passed as they stand.
                iResult = ApHydro.ApConfig.FindApLayers(cApLayers, sConfigName, sMsg, _
                                    m_caption, sHelpFile, m_caption, _
                                    1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, pForm, 1)

                ' A cancelled form overrides any code from FindApLayers, so OnClick returns
                ' without showing an error.
                If pForm.bCancelled Then
                    iResult = 1
                    Return iResult
                End If

                ' Each threshold falls back to 0 when its text box is empty or not numeric. For
                ' example, "abc" gives 0 and "2.5" gives 2.5. IsNumeric and CDbl both parse using
                ' the current culture.
                theform = pForm
                minDepth = 0
                txtValue = theform.txtMinDepth.Text
                If IsNumeric(txtValue) Then
                    minDepth = CDbl(txtValue)
                End If
                minArea = 0
                txtValue = theform.txtMinArea.Text
                If IsNumeric(txtValue) Then
                    minArea = CDbl(txtValue)
                End If
                minVolume = 0
                txtValue = theform.txtMinVolume.Text
                If IsNumeric(txtValue) Then
                    minVolume = CDbl(txtValue)
                End If
                minDA = 0
                txtValue = theform.txtMinDA.Text
                If IsNumeric(txtValue) Then
                    minDA = CDbl(txtValue)
                End If
                overwrite = theform.chkOverwrite.Checked

                Return iResult
            End With
        Catch ex As Exception
            ' An exception here becomes code 2, with its text in sMsg for OnClick to show.
            iResult = 2
            sMsg = "FindLayers,-192 " & ex.Message
        Finally
            ' Only the local reference is cleared; the form object is not closed or disposed here.
            theform = Nothing
        End Try
        Return iResult
    End Function
End Class
