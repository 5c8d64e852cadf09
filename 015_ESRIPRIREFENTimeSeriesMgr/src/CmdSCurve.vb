' Adds an ArcMap command that rescales design S-curve time series values for one region. OnClick
' first checks that the framework is loaded, loads the ArcHydroTools.xml configuration if it is
' not yet loaded, and makes the user save the document before ScaleSCurve runs. ScaleSCurve
' describes one feature layer and three tables and has the framework match them to map layers,
' using a collection of dialog and help parameters. A form then collects the fields, type IDs,
' region and operation type. TSProcessor does the scaling, writes to a timestamped log file and
' raises ShowMsg events, which are passed on to the progress manager.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports System.Windows.Forms

Namespace ESRI.PRIREFEN.TimeSeriesMgr
''' <summary>
''' The three GUIDs must match ClassId, InterfaceId and EventsId below, because COM identifies the
''' class, its interface and its events by them.
''' </summary>
<ComClass("f179e102-1cf1-4a0f-bc9d-d60a271fca03", "5a7e7a8a-52c3-4ccd-a714-09e841ca5838", "670706bd-4381-467d-8177-1b90f761c107")> _
<ProgId("ESRI.PRIREFEN.TimeSeriesMgr.CmdSCurve")> _
Public Class CmdSCurve
    Inherits BaseCommand

    Public Const ClassId As String = "f179e102-1cf1-4a0f-bc9d-d60a271fca03"
    Public Const InterfaceId As String = "5a7e7a8a-52c3-4ccd-a714-09e841ca5838"
    Public Const EventsId As String = "670706bd-4381-467d-8177-1b90f761c107"

    ''' <summary>
    ''' Set in OnCreate from the hook; OnClick and ScaleSCurve rely on it, so it stays Nothing if no
    ''' hook was given.
    ''' </summary>
    Private m_pApp As IApplication
    ''' <summary>
    ''' Assigned only when the hook is an ArcMap application, the same case in which the command is
    ''' enabled.
    ''' </summary>
    Private m_pMxDoc As IMxDocument
    Private Const DispFieldName = "DISPFIELD"
    ''' <summary>
    ''' Passed as the final argument when the feature layer descriptor is created.
    ''' </summary>
    Private Const TSDispLayerName As String = "HydroResponseUnit"
    ''' <summary>
    ''' Key under the configuration node that every GetFunctionParam lookup in this command reads
    ''' from.
    ''' </summary>
    Private Const K_FUNCTIONNAME As String = "TimeSeriesDisplay"


#Region "COM Registration Function(s)"
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)

        ' The doubled braces in the format string are literal braces, so the key reads
        ' CLSID\{f179e102-...}; the key goes into the ArcMap commands category, where the
        ' customize dialog finds the command.
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
        'Add any COM registration code after the ArcGISCategoryRegistration() call

    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)

        ' Removes the same category key that registration added.
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
        'Add any COM unregistration code after the ArcGISCategoryUnregistration() call

    End Sub

#End Region


    ''' <summary>
    ''' Declared WithEvents so pTSProcessor_ShowMsg receives its messages; each run of ScaleSCurve
    ''' replaces it with a new instance.
    ''' </summary>
    Private WithEvents pTSProcessor As TSProcessor

    Public Sub New()
        MyBase.New()
        Try
            ' The category and caption are what ArcMap shows in the customize dialog; a failure
            ' here is only traced and does not stop construction.
            m_category = "TimeSeries Management Tools" 'localizable text
            m_caption = "Scale Design SCurve"
            m_message = m_caption
            m_toolTip = "Create Scaled SCurve" 'localizable text
            m_name = Me.GetType().Name   'unique id, non-localizable (e.g."MyCategory_ArcMapCommand")
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)

        If Not hook Is Nothing Then
            m_pApp = hook
            ' The command is enabled only inside ArcMap; any other host leaves it disabled and
            ' m_pMxDoc unset.
            If TypeOf hook Is IMxApplication Then
                m_enabled = True
                m_pMxDoc = m_pApp.Document
            Else
                m_enabled = False
            End If
            If Not m_enabled Then
                Return
            End If

        End If

    End Sub


    Public Overrides Sub OnClick()
        ' Each guard in OnClick returns early, so the order is fixed: framework check,
        ' configuration load, save prompt, then the work.
        If Not ApConfig.ApFrameworkLoaded(m_pApp, False, Me.GetType.ToString()) Then

            Return
        End If

        If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
            'now let's initialize ApplicationConfig.XML
            ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel)
        End If

        'if necessary, save the current document. If true... user clicked Yes to save
        'if not (user clicks cancel/No) then get out of here
        If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, , m_caption) Then
            ' Reached when the user declines or cancels the save prompt.
            Return
        End If
        ScaleSCurve()
    End Sub
    Private Sub ScaleSCurve()
        Dim pUIDWork As UID = New UIDClass()
        pUIDWork.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
        ' Finds the framework work manager extension by its ProgID; Nothing means the extension is
        ' not loaded in this session.
        Dim docExt As ApProgworkMgr = m_pApp.FindExtensionByCLSID(pUIDWork)
        ' Declared outside Try so the Finally block can close the writer and dispose the form on
        ' every exit path.
        Dim sw As System.IO.StreamWriter = Nothing
        Dim frmGetSelection As frmGetInputParams = Nothing
        Try
            If docExt Is Nothing Then
                MsgBox("ApFramework is not loaded.", , m_caption)
                Return
            End If
            Dim sProcessLayer As String

            Dim sConfigNodeName As String
            ' Drops the previous processor so that the new instance created below is the one whose
            ' events are handled.
            If Not pTSProcessor Is Nothing Then
                pTSProcessor = Nothing
            End If

            sConfigNodeName = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")
            pTSProcessor = New TSProcessor

            'Then opens a form to setup the layers used in the process

            Dim sTargetTable As String = docExt.GetFunctionParam(sConfigNodeName, K_FUNCTIONNAME, "FromField", "", "")
            Dim pEmptyFields As ApFields

            'create HydroResponseUnit polyogn shapefile
            Dim pLayers As New ApLayers


            Dim pApLayer As ApLayer
            ' The feature layer accepts any geometry and may be created or cleared; tables are
            ' added under their tag names so they can be looked up by tag later.
            pApLayer = pLayers.Create(pTSProcessor.LN_DRAINAGEAREA, True, ApLayer.ApLayerType.FeatureLayer,
                                      ApLayer.ApLayerCreation.E_CanCreateAndClear,
                                      pEmptyFields, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryAny,
                                      esriFeatureType.esriFTSimple, False, TSDispLayerName)
            pLayers.Add(pApLayer, pApLayer.TagName)

            'create time series record table
            pApLayer = pLayers.Create(pTSProcessor.LN_TIMESERIES, True, ApLayer.ApLayerType.TableLayer)
            pLayers.Add(pApLayer, pApLayer.TagName)

            ' Unlike the other tables, the target table may be created or appended to.
            pApLayer = pLayers.Create(pTSProcessor.LN_TSTARGET, False, ApLayer.ApLayerType.TableLayer, ApLayer.ApLayerCreation.E_CanCreateOrAppend)
            pLayers.Add(pApLayer, pApLayer.TagName)

            'create program table "variable definition"
            pApLayer = pLayers.Create(pTSProcessor.LN_VARIABLEDEFINITION, True, ApLayer.ApLayerType.TableLayer)
            pLayers.Add(pApLayer, pApLayer.TagName)

            Dim sQuery As String = ""
            Dim iLayerType As Short = 1 'featurelayer
            ' Parameters for the layer selection dialog, each keyed by a resource string: title,
            ' help file, help topic, layer type (1 means feature layer), map name and
            ' configuration node.
            Dim colLayersByType As New ApFramework.dCollection

            Dim sDocName As String
            sDocName = docExt.GetElementName(m_pMxDoc.FocusMap)

            colLayersByType.Add(m_caption, docExt.GetResString(ApConfigWork.ApKeyConstants.E_Title))

            sProcessLayer = docExt.GetFunctionParam(sConfigNodeName, K_FUNCTIONNAME, docExt.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic), "", "")
            ' With no help topic in the configuration, the command caption is used as the topic.
            sProcessLayer = IIf(sProcessLayer = "", m_caption, sProcessLayer)
            sProcessLayer = ApConfigBasic.ConstructHelpTopic(sProcessLayer)
            colLayersByType.Add(ApConfigTSMgr.helpFileName, docExt.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName))
            colLayersByType.Add(sProcessLayer, docExt.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))
            colLayersByType.Add(iLayerType, docExt.GetResString(ApConfigWork.ApKeyConstants.E_LayerType))
            colLayersByType.Add(sDocName, docExt.GetResString(ApConfigWork.ApKeyConstants.E_MapName))
            colLayersByType.Add(sConfigNodeName, docExt.GetResString(ApConfigWork.ApKeyConstants.E_ConfigNodeName))


            'create a rass layer list and display
            Dim pGFTLayers As ApLayers
            ' Only the entry under the key 0 of the returned result is used.
            pGFTLayers = docExt.GetApLayersByCollection(pLayers, colLayersByType).GetValue(0)

            ' A Nothing or empty result ends the command without a message.
            If Not pGFTLayers Is Nothing Then


                If pGFTLayers.Count = 0 Then
                    Return
                End If

                pApLayer = pGFTLayers.GetApLayerByTagName("TSTABLE")

                Dim TSVarID As String = docExt.GetFunctionParam(sConfigNodeName, K_FUNCTIONNAME, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVARIDFIELD))
                Dim TSTime As String = docExt.GetFunctionParam(sConfigNodeName, K_FUNCTIONNAME, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSTIMEFIELD))
                Dim TSValue As String = docExt.GetFunctionParam(sConfigNodeName, K_FUNCTIONNAME, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVALUEFIELD))


                ' Empty configuration values fall back to the field names VARID, TSTIME and
                ' TSVALUE.
                TSVarID = IIf(TSVarID = "", "VARID", TSVarID)
                TSTime = IIf(TSTime = "", "TSTIME", TSTime)
                TSValue = IIf(TSValue = "", "TSVALUE", TSValue)


                pApLayer = pGFTLayers.GetApLayerByTagName(pTSProcessor.LN_TSTARGET)
                ' The target table is added to the focus map's table collection only when it
                ' resolved to an opened table.
                If Not pApLayer Is Nothing Then
                    If Not pApLayer.pTable Is Nothing Then
                        CType(m_pMxDoc.FocusMap, ITableCollection).AddTable(pApLayer.pTable)
                    End If

                End If


                Dim bSilent As Boolean
                ' The value returned here later decides whether creating the log directory runs
                ' silently.
                bSilent = pTSProcessor.initFrameworkOnly(docExt)

                'open a form to get field selection and OpType
                frmGetSelection = New frmGetInputParams

                frmGetSelection.initForm(pGFTLayers, pTSProcessor, "DesignRain")
                frmGetSelection.ShowDialog()
                ' Cancelling the form returns at once, and Finally still disposes the form.
                If frmGetSelection.bCancelled Then
                    Return
                End If

                Dim sRegionID As String
                sRegionID = frmGetSelection.cboRegionID.Text
                ' The form's placeholder for "no region" becomes an empty region ID before it is
                ' passed to the scaling call.
                If sRegionID = frmGetSelection.RegionNotDefined Then
                    sRegionID = ""
                End If

                'now get logfile
                Dim logFileName As String = docExt.pUtils.GetMxdPath(m_pApp)
                logFileName = logFileName & "LogFiles\"

                docExt.pUtils.MakeSureDirectoryExist(logFileName, bSilent)
                logFileName = logFileName & "Ap" & docExt.pUtils.pUtilsSup.getDateTimeAsString & ".log"

                sw = ApConfigBasic.OpenTextFileAsWriterStream(logFileName)
                ' The query is always empty here and the extra argument is 0; the success prompt
                ' appears only when the call returns a value greater than 0, and any other result
                ' ends silently.
                If pTSProcessor.ScaleTSValues_Region(pGFTLayers, frmGetSelection.FieldTSValue, frmGetSelection.TSTypeID_S,
                                                     frmGetSelection.TSTypeID_T, sQuery, sRegionID,
                                                     CType(frmGetSelection.OpTypeValue, TSProcessor.OpType), 0, sw) > 0 Then

                    If MsgBox("Scale Design SCurve operation successfully completed." & vbCrLf & vbCrLf &
                              "Would you like to open the logfile [" & logFileName & "]?", MsgBoxStyle.YesNo,
                              "Scale Design SCurve") = MsgBoxResult.Yes Then
                        ' Opens the log file with the program that Windows associates with .log
                        ' files.
                        System.Diagnostics.Process.Start(logFileName)
                    End If
                End If

            End If
        Catch ex As Exception
            ' Exceptions are written to the framework log and are not shown to the user.
            ApConfigBasic.write2Log("ScaleSCurve,-257 " & ex.ToString)
        Finally
            If Not sw Is Nothing Then
                sw.Close()
                sw = Nothing
            End If
            If Not frmGetSelection Is Nothing Then frmGetSelection.Dispose()

        End Try
    End Sub


    ''' <summary>
    ''' Passes processor messages to the progress manager, and DoEvents lets the UI repaint while
    ''' the long scaling run holds the UI thread.
    ''' </summary>
    Private Sub pTSProcessor_ShowMsg(ByVal sMsg As String) Handles pTSProcessor.ShowMsg
        pTSProcessor.pProgworkMgr.SetMsg(sMsg)
        Application.DoEvents()
    End Sub


End Class

End Namespace
