' Adds an ArcMap command that builds a drainage line feature class from the stream link and flow
' direction grids. OnClick runs its checks first: the Ap framework, the configuration file, a
' saved document and a Spatial Analyst license. It then calls FindLayersR, which puts both input
' layers and the DrainageLine output into one ApLayers collection. That collection goes to
' ArcHydroOp.DrainageLineProcessing while a cancellable progress dialog shows. On success, the
' same collection gives the output path, which is opened, added to the map and symbolized, and any
' exception in OnClick ends in a message box.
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


''' <summary>
''' Summary description for CmdDrainageLineProcessing.
''' </summary>
<Guid("81976e2f-bc46-4499-af46-4f6667909f77")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ESRI.PRIREFEN.ArcHydroTools.CmdDrainageLineProcessing")> _
  Public Class CmdDrainageLineProcessing
  Inherits BaseCommand

#Region "COM GUIDs"
  ' These GUIDs provide the COM identity for this class 
  ' and its COM interfaces. If you change them, existing 
  ' clients will no longer be able to access the class.
  Public Const ClassId As String = "81976e2f-bc46-4499-af46-4f6667909f77"
  Public Const InterfaceId As String = "d803bed8-3afb-4cb3-87e8-eb8ce4036bf1"
  Public Const EventsId As String = "d99aa5b6-2103-400f-9e02-f73ce7a9f952"
#End Region

  ''' <summary>
  ''' Set from the hook in OnCreate and then passed by OnClick to the framework check and the
  ''' saved-document check.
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
    ' Doubled braces give literal braces, so this GUID yields
    ' HKEY_CLASSES_ROOT\CLSID\{81976e2f-bc46-4499-af46-4f6667909f77}, the key registered into
    ' ArcMap's command category.
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    MxCommands.Register(regKey)

  End Sub
  ''' <summary>
  ''' Required method for ArcGIS Component Category unregistration -
  ''' Do not modify the contents of this method with the code editor.
  ''' </summary>
  Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
    ' Builds the same key as registration, so unregistering removes exactly the entry that was
    ' added.
    Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
    MxCommands.Unregister(regKey)

  End Sub

#End Region
#End Region

  Public Sub New()
    MyBase.New()

    ' A failure while setting the captions is only written to the trace output and does not stop
    ' construction.
    Try
      MyBase.m_category = "Arc Hydro Tools" 'localizable text 
      MyBase.m_caption = "Drainage Line Processing"  'localizable text 
      ' Message and tooltip are the full type name,
      ' ESRI.PRIREFEN.ArcHydroTools.CmdDrainageLineProcessing. m_name below is just
      ' CmdDrainageLineProcessing.
      MyBase.m_message = MyBase.GetType.ToString 'localizable text 
      MyBase.m_toolTip = MyBase.GetType.ToString 'localizable text
      MyBase.m_name = MyBase.GetType.Name  'unique id, non-localizable (e.g. "MyCategory_MyCommand")
    Catch ex As Exception
      System.Diagnostics.Trace.WriteLine(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Casts the hook to IApplication and enables the command only when the host is ArcMap
  ''' (IMxApplication); with a Nothing hook, this method sets neither the field nor the enabled
  ''' flag.
  ''' </summary>
  Public Overrides Sub OnCreate(ByVal hook As Object)
    If Not hook Is Nothing Then
      m_application = CType(hook, IApplication)

      'Disable if it is not ArcMap
      If TypeOf hook Is IMxApplication Then
        MyBase.m_enabled = True
      Else
        MyBase.m_enabled = False
      End If
    End If
  End Sub

  ''' <summary>
  ''' Each check below can end the click, either quietly or with a message: framework loaded,
  ''' configuration read (loaded on first use), document saved, Spatial Analyst licensed and layers
  ''' found. Only after all of them pass does the geoprocessing step start.
  ''' </summary>
  Public Overrides Sub OnClick()
    Dim retMsg As String
    Dim defaultLyrs As ApLayers

    Try
      If Not ApConfig.ApFrameworkLoaded(Me.m_application, False, Me.GetType.ToString) Then
        Exit Sub
      End If
      
      If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
        ' Loads ArcHydroTools.xml the first time; later clicks find it loaded and skip this.
        ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
      End If
      If ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_application, "", m_caption, False) = False Then
        Exit Sub
      End If

      ' ProgDebugLevel is a bit mask; the And isolates the DBApplyPrgLevel2 bit, so the log line
      ' is written whenever that bit is set, whatever other bits are on.
      If (ApConfigBasic.ProgDebugLevel And eApProgDebugLevel.DBApplyPrgLevel2) = eApProgDebugLevel.DBApplyPrgLevel2 Then
        ApConfig.Write2Log(MyBase.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
      End If

      ', check spatial analyst enabled
      RasterHelper.CheckSpatialAnalystLicense(retMsg)
      ' retMsg starts as Nothing, and in Visual Basic Nothing compares equal to an empty string,
      ' so only a message set by the license check ends the click here.
      If retMsg <> "" Then
        MsgBox(retMsg, MsgBoxStyle.Information, m_caption)
        Exit Sub
      End If

      'check existance of the necessary data
      Dim strMsg As String = ""
      ' defaultLyrs is still Nothing here; FindLayersR creates the collection through its ByRef
      ' parameter. OK falls through to the run, a cancel exits without a message, and any other
      ' code, including the error code from FindLayersR's own Catch, shows strMsg.
      Select Case FindLayersR(defaultLyrs, strMsg)
        Case ApConfig.eApFindLayers.ApFindLayersOK
        Case ApConfig.eApFindLayers.ApFindLayersCancelled
          Exit Sub
        Case Else
          ApConfigG.ShowMessage(strMsg, "", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0, False, -1)
          Exit Sub
      End Select

      Dim pGPMsg As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessages()
      Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = New CancelTracker()
      Dim pProgressDlgFact As IProgressDialogFactory = New ProgressDialogFactory
      ' The dialog is built on the same cancel tracker that is passed to DrainageLineProcessing,
      ' so its Cancel button reaches the running operation.
      Dim pProgressDlg As IProgressDialog2 = pProgressDlgFact.Create(pTrackCancel, 0)
      pProgressDlg.Description = "Generating Drainage Lines..."
      pProgressDlg.Title = m_caption
      pProgressDlg.Animation = esriProgressAnimationTypes.esriProgressSpiral
      pProgressDlg.CancelEnabled = True

      Dim success As Boolean
      ' The Finally hides the dialog even when the operation throws; the exception then reaches
      ' the outer Catch and is shown in a message box.
      Try
        success = ArcHydroOp.DrainageLineProcessing(defaultLyrs, pTrackCancel, pGPMsg, retMsg)
      Finally
        pProgressDlg.HideDialog()
      End Try
      pProgressDlg = Nothing
      pTrackCancel = Nothing
      ' Only retMsg decides which branch runs; a non-empty message is shown instead of loading the
      ' output.
      If retMsg <> "" Then
        MsgBox(retMsg, MsgBoxStyle.OkOnly, m_caption)
      Else
        ' process the result
        Dim pGPUtil As IGPUtilities2 = New GPUtilities
        Dim pApLyr As ApLayer
        Dim pFeaClass As IFeatureClass

        ' The tag matches the one registered in FindLayersR, and FullDataPathFC is read from the
        ' layer as FindApLayers resolved it.
        pApLyr = defaultLyrs.GetApLayerByTagName("DrainageLine")
        pFeaClass = pGPUtil.OpenFeatureClassFromString(pApLyr.FullDataPathFC)

        ApConfigWork.apProgMgr.pUtils.AddFeatureLayer(ApConfigWork.pApp, pFeaClass, pApLyr.Name, True, True)
        ApConfigAHT.ApplySymbology(ApConfigWork.apProgMgr, pApLyr, False)

        MsgBox(m_caption & " successfully completed.", MsgBoxStyle.OkOnly, m_caption)
      End If

    Catch ex As Exception
      MsgBox(ex.Message, MsgBoxStyle.OkOnly, Me.m_caption)
    End Try
  End Sub

#Region "private methods"
  ''' <summary>
  ''' Builds the list of layers the tool needs and has ApConfig.FindApLayers resolve them against
  ''' the configuration, returning an eApFindLayers code. StreamLink and FlowDirGrid are inputs,
  ''' while DrainageLine may be created and carries the HYDROID and GRIDID fields. The collection
  ''' comes back through the ByRef parameter, so OnClick can look up layers by tag name afterwards.
  ''' </summary>
  Private Function FindLayersR(ByRef cApLayers As ApLayers, ByRef sMsg As String) As Integer
    Dim lStartTime As Long
    Dim lRetVal As Integer = ApConfig.eApFindLayers.ApFindLayersOK
    Dim pApLayer As ApLayer
    Dim pApField As ApField
    Dim iUseCustForm As Integer = 0

    lStartTime = DateTime.Now.Ticks

    Dim cApFields As ApFields

    Try
      'check existance of the necessary data
      Dim cAppWork As ApProgworkMgr = ApConfigWork.apProgMgr

      ' Creates the collection when the caller passes Nothing, as OnClick does.
      If cApLayers Is Nothing Then cApLayers = New ApLayers()
      pApLayer = cApLayers.Create("StreamLink", True)
      cApLayers.Add(pApLayer, pApLayer.TagName)

      pApLayer = cApLayers.Create("FlowDirGrid", True)
      cApLayers.Add(pApLayer, pApLayer.TagName)

      'Polyline layer of simple drainage from direction raster
      pApLayer = cApLayers.Create("DrainageLine", False)
      ' Marks the output as one the lookup may create rather than one that must already exist.
      pApLayer.CanCreate = ApLayer.ApLayerCreation.apCanCreate

      cApFields = pApLayer.Fields

      pApField = cApFields.Create("HYDROID", ApField.ApFieldMustExist.apFldExistsAndDef)
      cApFields.Add(pApField, pApField.TagName)

      pApField = cApFields.Create("GRIDID", ApField.ApFieldMustExist.apFldExistsAndDef)

      cApFields.Add(pApField, pApField.TagName)

      ' The DrainageLine layer is added only after its fields are attached, so the collection
      ' holds its full definition.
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

      ' With iUseCustForm at 0, myForm is Nothing and iUseDescName stays 1 when both are passed to
      ' FindApLayers.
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

      ' The layout values above are passed along with the layers, the config node and the help
      ' file path: one column, a gap of 5, minimum widths of 100 and 60, and a character width of
      ' 0.8. The returned code goes back to OnClick unchanged.
      lRetVal = ApConfig.FindApLayers(cApLayers, strConfigFile, sMsg, strCall, _
              strHelpFile, strFromForm, iVerify, iUseCustForm, nCols, _
              iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, myForm, 1)


    Catch ex As Exception
      ' Any exception becomes the error code with the exception text in sMsg, which OnClick then
      ' shows.
      lRetVal = ApConfig.eApFindLayers.ApFindLayersError
      sMsg = "FindLayers,-192 " & ex.Message
    End Try

    Return lRetVal
  End Function

#End Region

End Class
