Imports ESRI.PRIREFEN
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro.ArcHydroOp
Imports ESRI.PRIREFEN.ApHydro.ApConfig

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display

Imports System.Runtime.InteropServices


''' <summary>
''' Drainage connectivity characterization
''' </summary>
''' <remarks></remarks>
<ComClass(CmdDrainageConnectivityCharacterization.ClassId, CmdDrainageConnectivityCharacterization.InterfaceId, CmdDrainageConnectivityCharacterization.EventsId)> _
<ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdDrainageConnectivityCharacterization")> _
Public Class CmdDrainageConnectivityCharacterization
    Inherits BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These three GUIDs are the COM identity of this command. Changing any of them registers
    ''' it as a different COM class.
    ''' </summary>
    Public Const ClassId As String = "1bc17a37-2b22-4d90-9eb8-379b6b59502a"
    Public Const InterfaceId As String = "f901ad9e-06c7-4a85-a65b-e4c22c02770d"
    Public Const EventsId As String = "b04f457d-362c-4bac-8827-f425665181c8"
#End Region

    Private m_application As IApplication

    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        'Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    '''  Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces in String.Format, so the key takes the
        ' registry form HKEY_CLASSES_ROOT\CLSID\{guid}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ' Unregister below must be given the same key that was registered here.
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    '''  Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region

    ''' <summary>
    ''' initialize 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Drainage Connectivity Characterization"
            ' Here the message and tooltip show the full type name, not the caption.
            m_message = Me.GetType().ToString()
            m_toolTip = Me.GetType().ToString()
            m_name = Me.GetType().Name

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' OnCreate event
    ''' </summary>
    ''' <param name="hook"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook Is Nothing Then Exit Sub
        ' The cast runs before the host check. A hook that is not an IApplication throws here
        ' instead of just leaving the command disabled.
        m_application = CType(hook, IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If

        If (m_enabled) Then

        End If


    End Sub
    ''' <summary>
    ''' OnClick event
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()
        Dim sError As String

        Try
            'AppLoaded is set True is ap application has been loaded 
            If ApConfig.ApFrameworkLoaded(m_application, False, Me.GetType().ToString()) = False Then Exit Sub
            ' The configuration XML is loaded only on the first click that finds it missing.
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ProgDebugLevel)
            If apProgMgr.pUtils.IsDocumentSaved(m_application, , m_caption) = False Then Exit Sub
            ' Only bit 2 of ProgDebugLevel controls this log line.
            If (ProgDebugLevel And 2) = 2 Then
                Write2Log(Me.GetType().ToString & " first time chking XMLFILE is loaded=" & XMLLoaded("ArcHydroTools.xml"))
            End If

            'Check if License is available
            RasterHelper.CheckSpatialAnalystLicense(sError)
            ' The licence check reports through sError. Any non-empty text stops the command
            ' before the layer lookup or the progress dialog.
            If sError <> "" Then
                MsgBox(sError, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            Dim pApLayers As ApLayers
            Dim lReply As Integer
            Dim sMsg As String = ""

            ' A result of 0 means the layers were resolved. A result of 1 ends silently. Any
            ' other value shows sMsg.
            lReply = FindLayersR(pApLayers, sMsg)
            Select Case lReply
                Case 1
                    'cancel or error opccured.  
                    Exit Sub
                Case 0

                Case Else
                    ShowMessage(sMsg)
                    Exit Sub
            End Select

            ' The same tracker is given to the dialog and to
            ' DrainageConnectivityCharacterization, so the cancel button can stop the run. The
            ' 0 means the dialog has no owner window.
            Dim pcancelTracker As ITrackCancel = New CancelTracker
            Dim pprogressDlg As IProgressDialog2 = (New ProgressDialogFactory).Create(pcancelTracker, 0)
            With pprogressDlg
                .Description = "Generating drainage connectivity..."
                .Title = m_caption
                .Animation = esriProgressAnimationTypes.esriProgressSpiral
                .CancelEnabled = True
            End With

            'where DrainArea is created in AHTools in ap code
            Const NumOfCells As Integer = 200000

            pApLayers = pApLayers
            ' NumOfCells and 400 are fixed values passed by position, so every run uses the
            ' same pair.
            Try
                ArcHydroOp.DrainageConnectivityCharacterization(pApLayers, ProgDebugLevel, pcancelTracker, Nothing, sError, NumOfCells, 400)
            Finally
                ' The dialog is hidden before the refresh and before any message box.
                pprogressDlg.HideDialog()
            End Try
            pcancelTracker = Nothing

            ' The refresh comes before the error check, so the map redraws whether or not the
            ' run set sError.
            apProgMgr.pMxDoc.ActiveView.Refresh()

            If sError <> "" Then
                MsgBox(sError, , m_caption)
                Exit Sub
            End If

            MsgBox(m_caption & " successfully completed.", , m_caption)


        Catch ex As Exception
            ' Exceptions from any step above are shown to the user under the command caption.
            MsgBox(ex.Message(), , m_caption)
        End Try
    End Sub

    'private function used to find necessary ap layers for this routine
    'this is different from ApConfig.FindApLayers
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim lReply As Integer
        FindLayersR = 0
        Dim cApLayer As ApLayer
        Dim cApField As ApField
        Dim iUseCustForm As Integer = 0

        Try
            Dim apProgMgr As ApProgworkMgr = ApConfigWork.apProgMgr
            'application and userform is determined by addid.  if userform is set to nothing for addid =0 
            'ProgForm is set to nothing here

            If cApLayers Is Nothing Then cApLayers = New ApLayers
            'FlowAccumulation    (not used in this subroutine)
            'Priority            (formerly AnalysisArea) (1 means analysed area, 0 means non analysed)
            'RealJunction (not used in this sub)        Junction point)
            'Basin (not used in this sub)               RealBasins
            'DrainageArea        (Drainage Areas)    

            lReply = 0
            'DEM from AtGeoprocessing
            cApLayer = cApLayers.Create("DEM", True)
            ' Input layers are registered with True. Output layers further down use False with
            ' apCreateIgnoreExisting. DEM and FlowDirGrid are matched without any field
            ' checks.
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'TaudemGrid from AtGeoprocessing
            cApLayer = cApLayers.Create("FlowDirGrid", True)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' DrainageArea must already carry HYDROID and ISPITTED. JUNCTIONID is created if
            ' absent, so the run can add it to an existing layer.
            cApLayer = cApLayers.Create("DrainageArea", True)
            With cApLayer.Fields
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.apMustExist)
                .Add(cApField, cApField.TagName)
                cApField = .Create("JUNCTIONID", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("ISPITTED", ApField.ApFieldMustExist.apMustExist)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' DrainageBoundary must already carry HYDROID and ISINCLUDED. ISDONE is created if
            ' absent.
            cApLayer = cApLayers.Create("DrainageBoundary", True)
            With cApLayer.Fields
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.apMustExist)
                .Add(cApField, cApField.TagName)
                .Add(cApField, cApField.TagName)
                cApField = .Create("ISINCLUDED", ApField.ApFieldMustExist.apMustExist)
                .Add(cApField, cApField.TagName)
                cApField = .Create("ISDONE", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'DrainagePoint from AtGeoprocessing
            cApLayer = cApLayers.Create("DrainagePoint", True)
            With cApLayer.Fields
                ' With apMayExist, a DrainagePoint layer without DRAINID does not fail the
                ' lookup.
                cApField = .Create("DRAINID", ApField.ApFieldMustExist.apMayExist)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'sjunction
            cApLayer = cApLayers.Create("DrainConn", True)
            ' All three FEATUREID fields are apMayExist, so none of them is required on
            ' DrainConn.
            With cApLayer.Fields
                cApField = .Create("FEATUREID", ApField.ApFieldMustExist.apMayExist)
                .Add(cApField, cApField.TagName)
                cApField = .Create("FEATUREID1", ApField.ApFieldMustExist.apMayExist)
                .Add(cApField, cApField.TagName)
                cApField = .Create("FEATUREID2", ApField.ApFieldMustExist.apMayExist)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'NetworkLine
            '======================================
            cApLayer = cApLayers.Create("HydroJunction", False, , ApLayer.ApLayerCreation.apCreateIgnoreExisting)
            ' HydroJunction is an output layer and every field is created if absent. ELEV is
            ' the only field given an explicit type, Double. The rest take the default type of
            ' Create.
            With cApLayer.Fields
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("NEXTDOWNID", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("FTYPE", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("ENABLED", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("ANCILLARYROLE", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("SCHEMAROLE", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("JUNCTION_PLACEMENT_DESC", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("ELEV", ApField.ApFieldMustExist.apCreate, esriFieldType.esriFieldTypeDouble)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'maynot be needed
            'NetworkLine 17 pipe of Junctions (sewer)
            'pipe line originally called HydroEdge
            '======================================
            cApLayer = cApLayers.Create("HydroEdge", False, , ApLayer.ApLayerCreation.apCreateIgnoreExisting)
            ' HydroEdge is an output layer. All of its fields are created if absent.
            With cApLayer.Fields
                cApField = .Create("HYDROID", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("DRAINID", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("FLOWDIR", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("FTYPE", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("EDGETYPE", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("ENABLED", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            'boundarydrainageline,  from AtGeoprocessing
            cApLayer = cApLayers.Create("BoundaryDrainageLine", False, , ApLayer.ApLayerCreation.apCreateIgnoreExisting)
            ' BoundaryDrainageLine is an output layer. DRAINID, LINKID and FTYPE are created
            ' if absent.
            With cApLayer.Fields
                cApField = .Create("DRAINID", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("LINKID", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
                cApField = .Create("FTYPE", ApField.ApFieldMustExist.apCreate)
                .Add(cApField, cApField.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            Dim sTitle As String = m_caption
            ' This node name is read through ApConfigWork for the same XML file that OnClick
            ' loads.
            Dim sNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim sCaption As String = m_caption
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim oUserForm As ApForm = Nothing
            ' With addid 0 no user form is built and FindApLayers receives Nothing.
            If iUseCustForm = 0 Then
                oUserForm = Nothing
            Else
                oUserForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' FindApLayers takes these options by position. Reordering the arguments changes
            ' which setting each value feeds.
            lReply = ApConfig.FindApLayers(cApLayers, sNodeName, sMsg, sTitle, sHelpFile, sCaption, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, oUserForm, 1)
        Catch ex As Exception
            ' Any exception maps to 2. OnClick then shows sMsg instead of treating the result
            ' as a cancel.
            lReply = 2
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        FindLayersR = lReply
    End Function

End Class
