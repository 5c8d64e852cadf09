Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' ArcMap command that builds drainage points from the flow accumulation grid, catchment grid and
''' catchment layers. The ComClass and ProgId attributes make it creatable through COM, which is how
''' ArcMap loads it.
''' </summary>
<ComClass(CmdDrainagePointProcessing.ClassId, CmdDrainagePointProcessing.InterfaceId, CmdDrainagePointProcessing.EventsId), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdDrainagePointProcessing")> _
Public Class CmdDrainagePointProcessing
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Keep these GUIDs fixed. registerType.GUID comes from ClassId, so a new value registers the
    ''' command under a different CLSID key.
    ''' </summary>
    Public Const ClassId As String = "50ad8ab6-5550-4df4-9944-9acda5eda6d7"

    Public Const InterfaceId As String = "2d99b722-88e0-404d-a225-3a951dd8813a"
    Public Const EventsId As String = "8848028f-363f-4be4-9d12-a2f0e814af2b"
    Private m_application As IApplication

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
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are String.Format escapes for literal braces, giving
        ' "HKEY_CLASSES_ROOT\CLSID\{50ad8ab6-5550-4df4-9944-9acda5eda6d7}".
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    ''' <summary>
    ''' m_caption is also used as the title of every message box and of the progress dialog, so
    ''' changing it changes all of them.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Drainage Point Processing"
            m_message = "Determine drainage points"
            m_toolTip = "Drainage Point Processing"
            m_name = Me.GetType.Name
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' The hook is stored even outside ArcMap, but the command is enabled and the configuration
    ''' loaded only when the hook is an IMxApplication.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = hook
            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
            Else
                m_enabled = False
            End If

            ' First check if XML is initialized. Don't load FrameworkApp (ApF.xml) it has conflict with Solid hydro
            If m_enabled = True Then
                If (ApConfig.XMLLoaded("ArcHydroTools.xml") = False) Then
                    ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Steps run in a fixed order: configuration, licence check, layer selection, processing, then
    ''' adding the output to the map. Any failure shows a message and returns before the next step.
    ''' A user cancel returns silently.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim sMsg As String
        Dim iRet As Integer
        Dim pApLayers As ApLayers

        Try
            ' First check if XML is initialized. Don't load FrameworkApp (ApF.xml) it has conflict with Solid hydro
            If (ApConfig.XMLLoaded("ArcHydroTools.xml") = False) Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' Only bit 2 of the debug level is tested. Levels 2, 3 and 6 write this log line;
            ' levels 1 and 4 do not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
            End If


            ' A non-empty sMsg means the licence check failed. The same variable is reused later
            ' for the processing error, so it must be empty once this check passes.
            RasterHelper.CheckSpatialAnalystLicense(sMsg)
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.Information, m_caption)
                Return
            End If

            ' find the list of layers (Grid)
            Dim sForm As String = ""
            pApLayers = New ApLayers
            ' 0 means continue, 1 means the user cancelled (no message), and any other value means
            ' sForm holds the error text.
            iRet = FindLayersR(pApLayers, sForm)
            If iRet <> 0 Then
                If iRet = 1 Then
                    Return
                Else
                    ApConfigG.ShowMessage(sForm, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)
                    Return
                End If
            End If

            ' start create new objects
            Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
            pTrackCancel = New ESRI.ArcGIS.Display.CancelTracker
            Dim pProgDlgFact As IProgressDialogFactory
            pProgDlgFact = New ProgressDialogFactory
            Dim pStepProgressor As IProgressDialog2
            ' The dialog is bound to pTrackCancel, so its Cancel button reaches the operation
            ' through the tracker passed in below.
            pStepProgressor = pProgDlgFact.Create(pTrackCancel, 0)

            With pStepProgressor
                .Description = "Generating Drainage Points..."
                .Title = m_caption
                .Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral
                .CancelEnabled = True
            End With

            ' Drainage Point Processing: ApLayers, ApLayer.Index,gptools,gpmessages,errormsg
            Try
                ArcHydroOp.DrainagePointProcessing(pApLayers, 0, pTrackCancel, Nothing, sMsg)
            Finally
                pStepProgressor.HideDialog()
            End Try
            pTrackCancel = Nothing

            ' Here sMsg holds the processing error, and the output is not added to the map.
            If sMsg <> "" Then
                MsgBox(sMsg, MsgBoxStyle.OkOnly, m_caption)
                Return
            End If

            ' save it to the map
            Dim pGpUtil As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
            pGpUtil = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass

            Dim fLayer As ApLayer
            Dim pOutFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            ' The tag must match the one created in FindLayersR. The path is that of the layer
            ' chosen or created on the form.
            fLayer = pApLayers.GetApLayerByTagName("DrainagePoint")
            pOutFC = pGpUtil.OpenFeatureClassFromString(fLayer.FullDataPathFC)
            ApConfigWork.apProgMgr.pUtils.AddFeatureLayer(ApConfigWork.pApp, pOutFC, fLayer.Name, True, True)
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, fLayer, False)

            ' sucessfully! 
            MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the layer requirements for the form and fills cApLayers with the user's choices.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        'Description:find Flow Accumulation, Catchment grid, Catchment and Drainage Point layers
        'Argument_in: cApLayers as ApLayers, if Nothing, create a new one, return it
        '             sMsg as String for error message
        'Argument_out:none
        'Return:     0: Success
        '            1: Cancel by user
        '           >1: Error message in sMsg
        Dim lTime1 As Long
        Dim cApLayer As ApLayer, cApFld As ApField
        Dim pApMxdoc As ApProgworkMgr
        Dim iUseCustForm As Integer

        lTime1 = Now().Ticks   ' take current time in ticks
        FindLayersR = 0        ' nothing wrong
        Try
            '   find layers
            pApMxdoc = ApConfigWork.apProgMgr
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers
            End If
            ' grid or fgdb: Flow accumulation grid
            cApLayer = cApLayers.Create("FlowAccGrid", True)
            ' add to the Layers collection (both apLayer and apdataset are added)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' grid or fgdb: CatchmentGrid
            cApLayer = cApLayers.Create("CatchmentGrid", True)
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' fgdb: Catchment
            cApLayer = cApLayers.Create("Catchment", True)
            With cApLayer.Fields
                ' Catchment is rejected unless it already has HYDROID.
                cApFld = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistYes)
                .Add(cApFld, cApFld.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' fgdb: DrainagePoint
            cApLayer = cApLayers.Create("DrainagePoint", False)
            ' The output may not exist yet, so the form is allowed to create it.
            cApLayer.CanCreate = ApLayer.ApLayerCreation.ApLayerCreationAlways
            With cApLayer.Fields
                ' These fields are added to the output when missing, so an existing point class
                ' without them is still accepted.
                cApFld = .Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExistAddIfMissing)
                .Add(cApFld, cApFld.TagName)
                cApFld = .Create("DRAINID", ApField.ApFieldMustExist.ApFieldMustExistAddIfMissing)
                .Add(cApFld, cApFld.TagName)
                cApFld = .Create("GRIDID", ApField.ApFieldMustExist.ApFieldMustExistAddIfMissing)
                .Add(cApFld, cApFld.TagName)
            End With
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' call generic function to retrieve layers
            '  FindApLayers(ByRef cApLayers As ApLayers, | ApLayers to fill
            '  ByVal sConfigFile As String|      xml file name with ApLayers section, default ="ArcHydroTools.xml",
            '  ByRef sMsg As String, | error message
            '  Optional ByVal sFormTitle As String = "", | form title 
            '  Optional ByVal sHelpURL As String = "", | help file URL
            '  Optional ByVal sCaption As String = "Data Layers", | form caption
            '  Optional ByVal iStartRow As Integer = 1,  | which row to start
            '  Optional ByVal iShowFlag As Integer = 0, | 0 show all relevant layers, 1=just show thoses exist
            '  Optional ByVal iAllowChange As Integer = 1, | 0=just show thoses in cApLayers, 1=allow add more layers
            '  Optional ByVal iColCntMain As Integer = 5, | number of columns in a row in main layers
            '  Optional ByVal iTotalWidth As Integer = 100, | percentage width of total columns in a row
            '  Optional ByVal iHeightBase As Integer = 60, | number of pixels for each row
            '  Optional ByVal dRowScale As Double = 0.8, | scaling from HeightBase for each row
            '  Optional ByVal iButtonFlag As Integer = 1, | 1=show all buttons (ok, cancel"
            '  Optional ByVal pApForm As ApForm = Nothing, | form to use for running find
            '  Optional ByVal iSuppressMsg As Integer = 0) As Integer '0=normal; 1=suppress any error message
            iUseCustForm = 0
            Dim iUseDescName As Integer = 1
            Dim pApForm As ApForm = Nothing
            ' iUseCustForm is fixed at 0 here, so no form is passed and iUseDescName stays 1. The
            ' other branch never runs.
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
            ' Arguments after the help path: start row 1, show all relevant layers (0), allow
            ' adding layers (1), 5 columns, 100% width, 60-pixel rows scaled by 0.8. The final 1
            ' suppresses messages, so the caller reports sMsg.
            FindLayersR = ApConfig.FindApLayers(cApLayers, ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), sMsg, m_caption, ApConfig.getExePath & ApConfigAHT.helpFileName, m_caption, 1, iUseCustForm, 1, 5, 100, 60, 0.8, iUseDescName, pApForm, 1)


        Catch ex As Exception
            ' 2 tells OnClick to show sMsg. The "-192" prefix marks where the text came from.
            FindLayersR = 2
            sMsg = "FindLayers,-192 " & ex.Message
            Return FindLayersR
        End Try
    End Function


End Class
