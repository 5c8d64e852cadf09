' Adds an ArcMap command that derives a flow accumulation grid from a flow direction grid.
' OnCreate and OnClick both load ArcHydroTools.xml if it is not loaded yet. OnClick then checks
' the Spatial Analyst license and calls FindLayersR to fill one ApLayers collection with the
' FlowDirGrid input and the FlowAccGrid output. ArcHydroOp.FlowAccumulation runs on that
' collection while a cancellable progress dialog shows. On success, the FlowAccGrid entry gives
' the raster path that is opened, added to the map and symbolized, and exceptions in OnClick end
' in a message box.
Imports System
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApHydro
Imports ApConfig = ESRI.PRIREFEN.ArcHydroTools.ApConfigAHT
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.esriSystem.esriXMLSerializeEnum

Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster


<Guid("c3522310-7d01-49cf-9a3f-c113a4ac2322")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdFlowAccumulation")> _
  Public Class CmdFlowAccumulation
    Inherits BaseCommand

#Region "COM GUIDs"
    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "c3522310-7d01-49cf-9a3f-c113a4ac2322"
    Public Const InterfaceId As String = "948d5e67-fd4f-4610-afec-568c02aec496"
    Public Const EventsId As String = "df9f4bd1-acf3-4a44-9be3-1ac6b2038a7c"
#End Region

    ''' <summary>
    ''' Set in OnCreate and used to load the configuration there and again in OnClick.
    ''' </summary>
    Private m_application As IApplication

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

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' Doubled braces are literal, so this GUID gives
        ' HKEY_CLASSES_ROOT\CLSID\{c3522310-7d01-49cf-9a3f-c113a4ac2322} for ArcMap's command
        ' category.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Uses the same key format, so the entry added at registration is the one removed.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Sub New()
        MyBase.New()

        Try
            MyBase.m_category = "Arc Hydro Tools" 'localizable text 
            MyBase.m_caption = "Flow Accumulation"  'localizable text 
            MyBase.m_message = "Determine flow accumulation grid" 'localizable text 
            MyBase.m_toolTip = "Flow Accumulation" 'localizable text
            ' GetType.Name gives the bare class name, CmdFlowAccumulation, without the namespace.
            MyBase.m_name = MyBase.GetType.Name  'unique id, non-localizable (e.g. "MyCategory_MyCommand")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Enables the command only inside ArcMap, and only in that case loads the configuration at
    ''' creation time.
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

            If m_enabled Then
              If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
              End If
             
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Dim strMsg As String
        Dim retMsg As String
        Try
            ' Repeats the load from OnCreate, so a click still proceeds if the configuration was
            ' not loaded when the command was created.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
            ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' ProgDebugLevel is a bit mask; the log line is written whenever the DBApplyPrgLevel2
            ' bit is set, whatever other bits are on.
            If (ApConfigBasic.ProgDebugLevel And eApProgDebugLevel.DBApplyPrgLevel2) = eApProgDebugLevel.DBApplyPrgLevel2 Then
            ApConfig.Write2Log(MyBase.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
            End If

            ', check spatial analyst enabled
            RasterHelper.CheckSpatialAnalystLicense(retMsg)
            ' retMsg starts as Nothing, which Visual Basic treats as equal to an empty string, so
            ' only a message from the license check stops the click.
            If retMsg <> "" Then
                MsgBox(retMsg, MsgBoxStyle.Information, m_caption)
                Exit Sub
            End If

            'check existance of the necessary data
            strMsg = ""
            ' The collection is created here, so the Nothing branch in FindLayersR does not run
            ' for this caller; the ByRef parameter returns the same collection, now filled.
            Dim cApLayers As New ApFramework.ApLayers
            ' OK continues to the run, a cancel exits quietly, and any other code shows strMsg.
            Select Case FindLayersR(cApLayers, strMsg)
                Case ApConfig.eApFindLayers.ApFindLayersOK
                Case ApConfig.eApFindLayers.ApFindLayersCancelled
                    Exit Sub
                Case Else
                    ApConfigG.ShowMessage(strMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
                    Exit Sub
            End Select

            Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = New CancelTracker()
            Dim pProgressDlgFact As IProgressDialogFactory = New ProgressDialogFactory
            ' The dialog shares the cancel tracker passed to FlowAccumulation, so its Cancel
            ' button reaches the running operation.
            Dim pProgressDlg As IProgressDialog2 = pProgressDlgFact.Create(pTrackCancel, 0)
            pProgressDlg.Description = "Generating Flow Accumulation..."
            pProgressDlg.Title = m_caption
            pProgressDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
            pProgressDlg.CancelEnabled = True

            Dim success As Boolean
            Try
                ' No GPMessages object is passed, so results come back only through retMsg. The
                ' Finally hides the dialog even if the call throws, after which the outer Catch
                ' shows the error.
                success = ArcHydroOp.FlowAccumulation(cApLayers, pTrackCancel, Nothing, retMsg)
            Finally
                pProgressDlg.HideDialog()
            End Try
            pProgressDlg = Nothing
            pTrackCancel = Nothing
            ' Only retMsg decides the branch; a non-empty message is shown and the output is not
            ' loaded.
            If retMsg <> "" Then
                MsgBox(retMsg, MsgBoxStyle.OkOnly, m_caption)
            Else
                ' process the result
                Dim pGPUtil As IGPUtilities2 = New GPUtilities
                Dim pApLyr As ApLayer
                Dim pRasDs As IRasterDataset

                ' Looks up the output by the tag registered in FindLayersR and opens it as a
                ' raster dataset from the path FindApLayers resolved, since the output is a grid
                ' rather than a feature class.
                pApLyr = cApLayers.GetApLayerByTagName("FlowAccGrid")
                pRasDs = pGPUtil.OpenRasterDatasetFromString(pApLyr.FullDataPathFC)

                ApConfig.AddRasterDatasetToMap(ApConfigWork.pApp, pRasDs, pApLyr.Name, False, False)
                ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pApLyr, False)

                MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, Me.m_caption)
        End Try
    End Sub

#Region "private methods"
    ''' <summary>
    ''' Lists the layers the tool needs, FlowDirGrid as input and FlowAccGrid as an output that may
    ''' be created, and has ApConfig.FindApLayers resolve them against the configuration. It returns
    ''' an eApFindLayers code, and the filled collection reaches OnClick through the ByRef
    ''' parameter.
    ''' </summary>
    Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
        Dim lStartTime As Long
        Dim lRetVal As Integer = ApConfig.eApFindLayers.ApFindLayersOK
        Dim pApLayer As ApLayer
        Dim iUseCustForm As Integer

        lStartTime = DateTime.Now.Ticks

        Try
            'check existance of the necessary data
            Dim cAppWork As ApProgworkMgr = ApConfigWork.apProgMgr

            If cApLayers Is Nothing Then cApLayers = New ApLayers()

            pApLayer = cApLayers.Create("FlowDirGrid", True)
            cApLayers.Add(pApLayer, pApLayer.TagName)

            ' The output is created with False and marked apCanCreate, so the lookup may create
            ' the grid instead of requiring it to exist.
            pApLayer = cApLayers.Create("FlowAccGrid", False)
            pApLayer.CanCreate = ApLayer.ApLayerCreation.apCanCreate

            cApLayers.Add(pApLayer, pApLayer.TagName)

            'check existance of the necessary data
            Dim strCall As String = m_caption
            Dim strConfigFile As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            Dim strHelpFile As String = ApConfig.getExePath & ApConfigAHT.helpFileName
            Dim strFromForm As String = m_caption
            Dim iVerify As Integer = 1

            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 60
            Dim dChar2Width As Double = 0.8
            Dim iUseDescName As Integer = 1
            Dim myForm As ApForm

            ' With iUseCustForm set to 0, myForm is Nothing and iUseDescName stays 1 when passed
            ' to FindApLayers.
            iUseCustForm = 0
            If iUseCustForm = 0 Then
                myForm = Nothing
            Else
                myForm = New ApUserForm
                If iUseCustForm = 1 Then
                    iUseDescName = 1
                Else
                    iUseDescName = 0
                End If
            End If

            ' Passes the layers, config node, help file path and layout values (one column, a gap
            ' of 5, minimum widths of 100 and 60, a character width of 0.8), then returns the code
            ' to OnClick unchanged.
            lRetVal = ApConfig.FindApLayers(cApLayers, strConfigFile, sMsg, strCall, _
                    strHelpFile, strFromForm, iVerify, iUseCustForm, nCols, _
                    iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, myForm, 1)

        Catch ex As Exception
            ' Any exception becomes the error code with the exception text in sMsg, which OnClick
            ' then shows.
            lRetVal = ApConfig.eApFindLayers.ApFindLayersError
            sMsg = "FindLayers,-192 " & ex.Message
        End Try

        Return lRetVal
    End Function

#End Region
End Class
