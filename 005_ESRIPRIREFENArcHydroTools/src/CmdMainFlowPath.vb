' An ArcMap command that builds a main flow path polyline layer from watershed, drainage line,
' catchment and DEM-derived raster inputs. OnClick runs the framework, configuration,
' saved-document and Spatial Analyst license checks, then calls FindLayersR, which declares the
' input layers and the output layer, shows FormMainFlowPath so the user can pick them and set a
' small-stream threshold in cells, and returns an error code. The threshold is written back to the
' MainFlowPath configuration so that the next run pre-fills it. The layers and the threshold then
' go to ExtractParams.MainFlowPath while a cancelable progress dialog is shown, and the outcome is
' reported in a message box.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.WshpTools
Imports ApConfig = ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster


''' <summary>
''' Summary of CmdMainFlowPath.
''' </summary>
<Guid("1da99d8d-8e92-406e-9aee-1d34bb7dccd8"), _
   ClassInterface(ClassInterfaceType.None), _
   ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdMainFlowPath")> _
Public Class CmdMainFlowPath
    Inherits BaseCommand
#Region "COM Registration Function(s)"
    ''' <summary>
    ''' COM calls this while the assembly is registered; it forwards to the helper that writes the
    ''' ArcMap command category entry.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub


    ''' <summary>
    ''' The doubled braces produce literal braces, so the key has the form
    ''' HKEY_CLASSES_ROOT\CLSID\{guid}, the key under which COM registers the class.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)

        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' ClassId repeats the Guid attribute on the class; change them together.
    ''' </summary>
    Public Const ClassId As String = "1da99d8d-8e92-406e-9aee-1d34bb7dccd8"
    Public Const InterfaceId As String = "ff5d7e99-3e3e-4b3e-82e0-3d06d3370ddd"
    Public Const EventsId As String = "b74efbcb-44ad-47ae-b23e-459f557e9890"

    ''' <summary>
    ''' Set in OnCreate and required by every framework check in OnClick; it stays Nothing if no
    ''' hook was given.
    ''' </summary>
    Private m_application As IApplication

    Public Sub New()
        MyBase.New()
        Try
            m_category = "Arc Hydro Tools"
            ' This fixed caption titles every message box and the progress dialog of this command.
            m_caption = "Main Flow Path"
            m_message = m_caption
            m_toolTip = m_caption
            m_name = Me.GetType.Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' CType throws for a hook that is not an IApplication; the command is enabled only inside
    ''' ArcMap, and a Nothing hook leaves the enabled flag unchanged.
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
        End If
    End Sub

    Public Overrides Sub OnClick()

        Dim sMsg As String
        'ApplicationRef member variable that stores the reference to the ArcMap Application object.
        Try
            ' The framework must be loaded before the configuration and apProgMgr are used; the
            ' configuration is read only if it is not loaded yet, and an unsaved document stops
            ' the command.
            If Not ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType.ToString) Then Return
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel)
            If Not apProgMgr.pUtils.IsDocumentSaved(m_application, , m_caption, False) Then Return
            If (ProgDebugLevel And DebugMode.ProgramFlowCheck) = DebugMode.ProgramFlowCheck Then ApConfig.Write2Log((Me.GetType.ToString + " first time chking XMLFILE is loaded=") & ApConfig.XMLLoaded("ArcHydroTools.xml"))

            ' An unset sMsg compares equal to "" in VB, so an empty license message lets the
            ' command continue.
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Return
            End If

            Dim sDebugMsg As String = ""
            Dim dNumCells As Double
            Dim pApLayers As ApLayers
            ' FindLayersR creates pApLayers and fills dNumCells; code 1 means the user cancelled
            ' the form and ends the command silently, while any other non-zero code shows its
            ' message. dNumCells stays 0 if the form held no numeric text.
            Dim nError As Integer = FindLayersR(pApLayers, dNumCells, sDebugMsg)
            If nError <> 0 Then
                If nError = 1 Then
                    Return
                Else
                    ApConfigG.ShowMessage(sDebugMsg)
                    Return
                End If
            End If

            ' The threshold is saved before extraction runs, so a run that later fails still keeps
            ' the entered value for the next run.
            apProgMgr.SetFunctionParam(ApConfig.ConfigNodeName(), "MainFlowPath", "SmallStreamThresholdNumCells", dNumCells)

            'Use the ApLayers
            Dim ipTrackCancel As ITrackCancel = New CancelTracker
            Dim progDialogFact As IProgressDialogFactory = New ProgressDialogFactory
            'ipTrackCancel must be non-Nothing.At least until the method that referenced it returns.
            Dim pProgressD As IProgressDialog2 = progDialogFact.Create(ipTrackCancel, 0)
            pProgressD.Description = "Generating main flow path..."
            pProgressD.Title = m_caption
            pProgressD.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgressD.CancelEnabled = True

            Try
                ' The Finally hides the dialog even when the extraction throws; that exception
                ' then reaches the outer Catch and is shown.
                WshpTools.ExtractParams.MainFlowPath(pApLayers, dNumCells, 0, ipTrackCancel, Nothing, sMsg)
            Finally
                pProgressD.HideDialog()
            End Try
            ipTrackCancel = Nothing

            ' A non-empty sMsg after the extraction is shown as is; otherwise completion is
            ' reported.
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
            Else
                MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Me.m_caption)
        End Try


    End Sub

    ''' <summary>
    ''' Returns 0 on success, 1 when the user cancels the form, the FindApLayers code otherwise, or
    ''' 2 after an exception; numCells is changed only when the form text is numeric.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef numCells As Double, ByRef sMsg As String) As Integer

        Dim nError As Integer = 0 'Default=no error
        Dim oApLayer As ApLayer
        Dim oApField As ApField
        ' iUseCust is fixed at 1, which selects FormMainFlowPath with layer descriptions further
        ' down.
        Dim iUseCust As Integer = 1
        Try
            With apProgMgr
                If cApLayers Is Nothing Then cApLayers = New ApLayers

                ';Required layer "Watershed" 				Subbasins_ph
                oApLayer = cApLayers.Create("Watershed", True)
                With oApLayer.Fields
                    oApField = .Create("HYDROID", ApField.ApFieldMustExist.MustAlreadyExist)
                    .Add(oApField, oApField.TagName)
                End With
                cApLayers.Add(oApLayer, oApLayer.TagName)

                ';Required layer "WatershedPoint" 			SubbasinPoint_pp
                oApLayer = cApLayers.Create("WatershedPoint", True)
                With oApLayer.Fields
                    oApField = .Create("DRAINID", ApField.ApFieldMustExist.MustAlreadyExist)
                    .Add(oApField, oApField.TagName)
                End With
                cApLayers.Add(oApLayer, oApLayer.TagName)

                ';Required layer "DrainageLayer" 			DrainageLine_pl
                oApLayer = cApLayers.Create("DrainageLine", True)
                With oApLayer.Fields
                    oApField = .Create("HYDROID", ApField.ApFieldMustExist.MustAlreadyExist)
                    .Add(oApField, oApField.TagName)
                    oApField = .Create("DRAINID", ApField.ApFieldMustExist.MustAlreadyExist)
                    .Add(oApField, oApField.TagName)
                    oApField = .Create("FROMNODE", ApField.ApFieldMustExist.MustAlreadyExist)
                    .Add(oApField, oApField.TagName)
                    oApField = .Create("TONODE", ApField.ApFieldMustExist.MustAlreadyExist)
                    .Add(oApField, oApField.TagName)
                    oApField = .Create("DRAINAREA", ApField.ApFieldMustExist.MustAlreadyExist)
                    .Add(oApField, oApField.TagName)
                End With
                cApLayers.Add(oApLayer, oApLayer.TagName)

                oApLayer = cApLayers.Create("Catchment", True)
                With oApLayer.Fields
                    oApField = .Create("HYDROID", ApField.ApFieldMustExist.MustAlreadyExist)
                    .Add(oApField, oApField.TagName)
                End With
                cApLayers.Add(oApLayer, oApLayer.TagName)

                ' The raw DEM, flow direction and flow accumulation layers are required but
                ' declare no fields.
                oApLayer = cApLayers.Create("RawDEM", True)
                cApLayers.Add(oApLayer, oApLayer.TagName)
                oApLayer = cApLayers.Create("FlowDirGrid", True)
                cApLayers.Add(oApLayer, oApLayer.TagName)
                oApLayer = cApLayers.Create("FlowAccGrid", True)
                cApLayers.Add(oApLayer, oApLayer.TagName)

                ' MainFlowPath is the output layer: optional, typed at run time, created by
                ' copying a type, with polyline geometry and HYDROID and DRAINID fields.
                oApLayer = cApLayers.Create("MainFlowPath", False, ApLayer.ApLayerType.SetAtRuntime, ApLayer.ApLayerCreation.CopyType, , ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline)
                With oApLayer.Fields
                    oApField = .Create("HYDROID", ApField.ApFieldMustExist.MustExistInput)
                    .Add(oApField, oApField.TagName)
                    oApField = .Create("DRAINID", ApField.ApFieldMustExist.MustExistInput)
                    .Add(oApField, oApField.TagName)
                End With
                cApLayers.Add(oApLayer, oApLayer.TagName)
            End With
            'Show the FindApLyr dialog.


            Dim sCaption As String = m_caption
            Dim sInstructFileName As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sFormCaption As String = m_caption
            Dim iVerify As Integer = 0
            Dim nCols = 1
            Dim iGap = 5
            Dim iMinInputWidth = 100
            Dim iMinLabelWidth = 60
            Dim dChar2Width = 0.8
            Dim iUseDescName = 1
            Dim oForm As ApForm = Nothing
            If iUseCust = 0 Then
                oForm = Nothing
            Else
                oForm = New FormMainFlowPath
                If iUseCust = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' The stored threshold is used when it is non-empty and numeric, otherwise 450; for
            ' example, "300" is kept, while "" or "abc" becomes 450.
            Dim sNumCells As String = apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(), "MainFlowPath", "SmallStreamThresholdNumCells", "")
            sNumCells = IIf(sNumCells = "", 450, sNumCells)
            sNumCells = IIf(IsNumeric(sNumCells), sNumCells, 450)
            ' frm is the same object as oForm, so filling its text box before FindApLayers
            ' pre-fills the dialog.
            Dim frm As FormMainFlowPath = CType(oForm, FormMainFlowPath)

            frm.txtNumCells.Text = sNumCells
            nError = ApConfig.FindApLayers(cApLayers, ApConfig.ConfigNodeName("ArcHydroTools.xml"), sMsg, sFormCaption, sInstructFileName, sCaption, iVerify, iUseCust, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, oForm, 1)
            ' A cancelled form returns 1 before the threshold is read, so numCells keeps its
            ' incoming value.
            If oForm.bCancelled Then Return 1

            ' CLng rounds to the nearest whole number, with halves going to the even number:
            ' "450.5" gives 450 and "451.5" gives 452. A value too large for Long throws and ends
            ' up as error 2.
            sNumCells = frm.txtNumCells.Text
            If IsNumeric(sNumCells) Then
                numCells = CLng(sNumCells)
            End If


        Catch ex As Exception
            ' Any exception, including one from the form cast or from CLng, becomes error code 2
            ' with the exception text placed after a fixed prefix.
            nError = 2
            sMsg = "FindLayers,-192 " & ex.Message

        End Try

        Return nError
    End Function


End Class
