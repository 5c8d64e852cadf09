Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ArcHydroTools.ApConfigAHT

''' <summary>
''' A COM-visible ArcMap command; the three GUIDs below must stay equal to the Guid attribute and
''' the ComClass arguments, or registration and the command's identity will not match.
''' </summary>
<Guid("4ceb4af7-0372-4989-8f19-2c2fe7e153b2"), _
 ClassInterface(ClassInterfaceType.None), _
 ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdBuildWalls")> _
Public Class CmdBuildWalls
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "4ceb4af7-0372-4989-8f19-2c2fe7e153b2"
    Public Const InterfaceId As String = "37578171-07c8-45f2-a51c-48b587ff94a2"
    Public Const EventsId As String = "4bcac185-1604-42ca-9dfe-13b38d8e9f8d"
#End Region

#Region "COM Registration Function(s)"
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)

        'Add any COM registration code after the ArcGISCategoryRegistration() call
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)

        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Add any unique registration code here
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Add any unique unregistration code here
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

#End Region

    Private m_application As IApplication

    Public Sub New()
        MyBase.New()

        Try
            m_category = "Arc Hydro Tools"
            m_caption = "Build Walls"
            m_message = "Build walls onto a DEM"
            m_toolTip = "Build Walls"
            m_name = Me.GetType.Name

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub


    Public Overrides Sub OnCreate(ByVal hook As Object)

        If Not hook Is Nothing Then

            m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)

            'Disable if it is not ArcMap
            If TypeOf hook Is IMxApplication Then
                ' The command is enabled only under ArcMap, and only then is the config loaded.
                m_enabled = True
            Else
                m_enabled = False
            End If
            If m_enabled Then
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ' The XMLLoaded guard keeps the config from being loaded twice when OnClick
                    ' runs the same check.
                    Call ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
                End If
            End If

        End If

    End Sub

#Region "collect input parameters"

    'This function checks whether all required layers exist on the map and
    'if their alias matches the context.  It then populates the arguments 
    'using information from cApLayers.
    'returns 0 - success, 1 - user input OK but wants to cancel, 
    '2 - fatal errors, e.g. required layers are not available, errors rasied
    '3 - Invalid input, , e.g. user input provides invalid value, for example
    'a point file path is specified but the file does not exists, throws warning message
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef innerWallHeight As Double, _
                                 ByRef innerWallBuffer As Double, ByRef breachLineBuffer As Double, _
                                 ByRef sMsg As String) As Integer
        Dim T0 As Long
        T0 = System.DateTime.Now.Ticks 'In 100s of a nano second

        Dim bReturn As Integer = 0 '0, sucess or 1, user input OK but wants to cancel, 2 fatal erros
        Dim cApLayer As ApLayer = Nothing
        ' iUseCustForm is fixed at 1, so the branch below always builds a
        ' FormBuildWalls as the starting form and iUseDescName is always 1; pStartingForm is
        ' therefore set when bCancelled is read.
        Dim iUseCustForm As Integer = 1
        Dim sTitle As String = m_caption
        Dim iVerify As Integer = 1
        Dim nCols As Integer = 1
        Dim iGap As Integer = 5
        Dim iMinInputWidth As Integer = 100
        Dim iMinLabelWidth As Integer = 60
        Dim dChar2Width As Double = 0.8
        Dim pStartingForm As ApForm = Nothing
        Dim cFormBuildWalls As FormBuildWalls

        Try
            Dim pMx As ApProgworkMgr = ApConfigWork.apProgMgr

            'Create an instance of Apayers, then add Aplayer individually to AppLayers, then call event handler
            If cApLayers Is Nothing Then
                cApLayers = New ApLayers()
            End If

            cApLayer = cApLayers.Create("DEM", CType(1, Boolean))
            cApLayers.Add(cApLayer, cApLayer.TagName)

            cApLayer = cApLayers.Create("ExtWallPoly", CType(1, Boolean))
            cApLayer.AllowNull = True
            cApLayers.Add(cApLayer, cApLayer.TagName)

            cApLayer = cApLayers.Create("IntWallFeature", CType(1, Boolean))
            cApLayer.AllowNull = True
            cApLayers.Add(cApLayer, cApLayer.TagName)

            cApLayer = cApLayers.Create("BreachLine", CType(1, Boolean))
            cApLayer.AllowNull = True
            cApLayers.Add(cApLayer, cApLayer.TagName)

            ' OnClick fetches this layer by the tag "WalledDEM" after BuildWalls and opens it from
            ' FullDataPathFC, so the tag must match there.
            cApLayer = cApLayers.Create("WalledDEM", CType(0, Boolean))
            cApLayer.CanCreate = ApLayer.ApLayerCreation.ApLayerFromOutAlg
            cApLayers.Add(cApLayer, cApLayer.TagName)

            '-==============================================================
            'Setup parameters for FindApLayers
            Dim sCFGFullFilename As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim sHelpFile As String = ApConfig.getExePath & helpFileName
            Dim iUseDescName As Integer = 1
            If (iUseCustForm = 0) Then
                pStartingForm = Nothing
            Else
                cFormBuildWalls = New FormBuildWalls()
                pStartingForm = cFormBuildWalls
                If (iUseCustForm = 1) Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If
            bReturn = ApConfig.FindApLayers(cApLayers, sCFGFullFilename, sMsg, sTitle, sHelpFile, m_caption, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, pStartingForm, 1)
            ' Cancel is taken from the form, not from the FindApLayers result, so a cancel on the
            ' form returns 1 and OnClick exits without a message.
            If pStartingForm.bCancelled Then
                bReturn = 1
            Else
                cFormBuildWalls = DirectCast(pStartingForm, FormBuildWalls)
                ' CDbl throws on blank or non-numeric text and follows the current culture; the
                ' exception lands in the Catch below and comes back as code 2 with the
                ' "FindLayers,-192" prefix.
                innerWallBuffer = CDbl(cFormBuildWalls.txtInnerWallBuffer.Text)
                innerWallHeight = CDbl(cFormBuildWalls.txtInnerWallHeight.Text)
                breachLineBuffer = CDbl(cFormBuildWalls.txtInnerWallBuffer.Text)
            End If

        Catch ex As Exception
            ' Any exception raised while building the layer list, showing the form or reading its
            ' values is reported as code 2, and OnClick shows sMsg.
            bReturn = 2 'RTN_CODE_FATAL_ERROR
            sMsg = "FindLayers,-192 " + ex.Message
        End Try

        Return bReturn

    End Function

#End Region


    Public Overrides Sub OnClick()

        Dim msg As String
        Dim sErrorMsg As String
        Dim bReturn As Integer
        Dim pApLayers As ApLayers
        Dim innerWallHeight, innerWallBuffer, breachLineBuffer As Double

        Try
            'Lazy initialization, watershed process core will check if already loaded, only initialize if it is not.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                Call ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' Only bit 2 of ProgDebugLevel gates this entry, so levels such as 2, 3 or 6 all log
            ' it.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                Call ApConfig.Write2Log(Me.[GetType]().ToString() & " first time chking XMLFILE is loaded=" & CStr(ApConfig.XMLLoaded("ArcHydroTools.xml")), False, -1L, True, "", Nothing)
            End If

            'check whether the extension is allowed
            Call ESRI.PRIREFEN.ApHydro.RasterHelper.CheckSpatialAnalystLicense(msg)
            ' In VB an unset msg compares equal to "", so an empty message means the Spatial
            ' Analyst check passed and the command goes on.
            If msg <> "" Then
                MsgBox(msg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            'initialize variables
            sErrorMsg = ""

            'collect parameters
            pApLayers = New ApLayers
            ' Code 1 exits quietly; codes 2 and 3 both show sErrorMsg.
            bReturn = FindLayersR(pApLayers, innerWallHeight, innerWallBuffer, breachLineBuffer, sErrorMsg)        'bReturn = 0 if succeed otherwise 1 user cancel, 2 error, 3 invalid input
            If bReturn <> 0 Then
                If bReturn = 1 Then
                    Exit Sub
                Else
                    ApConfigG.ShowMessage(sErrorMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), False, -1L)        'user did not specify enough information 
                    Exit Sub
                End If
            End If

            'create a cancel traker and progress bar
            Dim pTrackCancel As ITrackCancel = New CancelTrackerClass
            ' The dialog is created on the same tracker passed to BuildWalls, so its cancel button
            ' reaches the running process.
            Dim pProgDialog2 As IProgressDialog2 = New ProgressDialogFactoryClass().Create(pTrackCancel, 0)
            With pProgDialog2
                .Description = "Building Walls..."
                .Title = m_caption
                .Animation = esriProgressAnimationTypes.esriProgressSpiral
                .CancelEnabled = True
            End With

            '=========================================================================
            ' call the build walls process to create the walled DEM
            '-------------------------------------------------------------------------
            Try
                ArcHydroOp.BuildWalls(pApLayers, innerWallHeight, innerWallBuffer, breachLineBuffer, pTrackCancel, Nothing, msg)
            Finally
                ' The dialog is hidden before any message box so it does not stay open over it.
                pProgDialog2.HideDialog()
            End Try
            pTrackCancel = Nothing
            ' A non-empty msg stops here, so the walled grid is added to the map only when
            ' BuildWalls leaves msg empty.
            If msg <> "" Then
                MsgBox(msg, MsgBoxStyle.OkOnly, m_caption)
                Exit Sub
            End If

            Dim walledDem As ApLayer = pApLayers.GetApLayerByTagName("WalledDEM")
            'add layer to map
            Dim pGPUtil As IGPUtilities2 = New GPUtilities
            Dim pDs As IRasterDataset = pGPUtil.OpenRasterDatasetFromString(walledDem.FullDataPathFC)
            ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, pDs, walledDem.Name, False, False)
            ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, walledDem, False)

            MsgBox(m_caption + " successfully completed.", MsgBoxStyle.OkOnly, m_caption)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, m_caption)

        End Try

    End Sub

End Class
