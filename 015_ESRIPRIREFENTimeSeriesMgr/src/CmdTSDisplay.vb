' ArcMap command that gathers the time series display settings, checks the layers and tables the
' user picks, and opens the time-step form. The command is registered under the ArcMap commands
' category. OnCreate enables it only inside ArcMap and loads the configuration file. OnClick makes
' sure that configuration is loaded, then calls TimeSeriesDisp. That method asks the framework for
' a target feature layer, a time series table and a variable definition table, and reads defaults
' from the TimeSeriesDisplay section. It passes everything to a new TSProcessor and then to
' frmTimeSteps through one keyed collection.
Option Explicit On
Option Strict On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.ArcGIS.Geometry
Imports System.Xml

Namespace ESRI.PRIREFEN.TimeSeriesMgr
<ComClass(CmdTSDisplay.ClassId, CmdTSDisplay.InterfaceId, CmdTSDisplay.EventsId), ProgId("ESRI.PRIREFEN.TimeSeriesMgr.CmdTSDisplay")> _
Public Class CmdTSDisplay
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand
    ''' <summary>
    ''' Name of the field on the display layer that holds each feature's value for the current step.
    ''' It is passed to the processor under the E_DISPFIELD key.
    ''' </summary>
    Private Const DispFieldName As String = "DISPFIELD"
    ''' <summary>
    ''' Default layer name offered for the target layer when the framework asks the user to choose
    ''' one.
    ''' </summary>
    Private Const TSDispLayerName As String = "HydroResponseUnit"
    Private m_application As IApplication
    Private m_pMxDoc As IMxDocument
    ''' <summary>
    ''' Recreated on every click, so each run works with a fresh processor and the field holds only
    ''' the latest one.
    ''' </summary>
    Private pTSProcessor As TSProcessor

    ''' <summary>
    ''' COM registration hook that adds the class to the ArcMap commands category, so ArcMap can
    ''' list the command.
    ''' </summary>
    <ComRegisterFunction(), _
    ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub
    ''' <summary>
    ''' Builds a key such as HKEY_CLASSES_ROOT\CLSID\{cec39057-c870-4533-ad04-e396872b131b}; the
    ''' doubled braces in the format string produce literal braces around the GUID.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        'Throws an error if register type is nothing
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub
    ''' <summary>
    ''' These three GUIDs feed the ComClass attribute and give the command its COM identity;
    ''' changing them makes it a different COM class.
    ''' </summary>
    Public Const ClassId As String = "cec39057-c870-4533-ad04-e396872b131b"
    Public Const InterfaceId As String = "5a4984dd-85a7-4492-9b75-cfeeb4f7d2e3"
    Public Const EventsId As String = "35cba62b-67d2-474c-b12d-5780ea50c8e7"

    Public Sub New()
        Try
            m_category = "TimeSeries Management Tools" 'localizable text
            m_caption = "Display Time Series" 'localizable text
            m_message = "Display Time Series"  'localizable text 
            m_toolTip = "Display Time Series"  'localizable text 
            ' Resolves to "CmdTSDisplay", which BaseCommand uses as the command's unique name.
            m_name = MyBase.GetType.Name  'unique id, non-localizable 
        Catch ex As Exception
            Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The hook is cast to IApplication before the ArcMap test, and the configuration is
    ''' initialised only when the command is enabled.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)
            m_pMxDoc = CType(m_application.Document, IMxDocument)
            ' Disable if it is not ArcMap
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
    ''' <summary>
    ''' Loads the configuration again here in case OnCreate skipped it or it was unloaded. When bit
    ''' 2 of the debug level is set, a log line records whether the file is loaded.
    ''' </summary>
    Public Overrides Sub OnClick()
        If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
            ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
        End If
        If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
            ApConfig.Write2Log(MyBase.GetType.ToString & _
                                        " first time chking XMLFILE is loaded=" & _
                                        ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1L, True, "", Nothing)
        End If
        TimeSeriesDisp()
    End Sub

    ''' <summary>
    ''' A missing framework or an empty layer result ends the method silently. A framework error
    ''' other than a cancel is shown, and any exception is reported in a message box.
    ''' </summary>
    Private Sub TimeSeriesDisp()
        Dim pUid As New UID
        Dim pApProgMgr As ApProgworkMgr
        Dim pApLayer As ApLayer
        Dim pApField As ApField
        Dim ApRslts As dCollection
        Dim sValue As String
        Dim sTSFieldName As String
        Dim sTSvalueFieldName As String
        Dim sTSvarIDFieldName As String
        Dim sTSvarIDVarDefFieldName As String
        Dim bIsFGdb As Boolean
        Dim pTSworkspace As IWorkspace
        Dim apLayers As ApLayers
        Dim tsFromField As String
        Dim tsToField As String
        Dim tsToTable As String
        Dim LinkFieldE As TSLinkField
        Dim pCollection As dCollection
        Dim timeStepForm As frmTimeSteps
        Dim iTimeSteps As Integer
        Dim pTSTable As ApLayer
        Dim pVarDefTable As ApLayer
        Dim ValueRange1 As String
        Dim ValueRange2 As String
        Dim NumberFormat As String
        Dim ColorRampAlgorithm As String
        Dim ValueRange As String
        Dim argsArray As dCollection
        Dim pTSDispLayer As ApLayer
        Dim pWorkSpaceTS As IWorkspace
        Dim pDs As IDataset
        Dim MapMargin As Single
        Dim MapTopVerticalMargin As Single
        Try
            ' If the framework is not loaded the command stops without a message; otherwise the
            ' configuration is loaded with initConfig.
            If ApConfig.ApFrameworkLoaded(m_application, False, "") Then
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel, "")
                End If
            Else
                Return
            End If

            pApProgMgr = ApConfigWork.apProgMgr
            If pApProgMgr Is Nothing Then
                MsgBox("ApFramework is not loaded.")
                Return ' Abort
            End If
            If Not pTSProcessor Is Nothing Then pTSProcessor = Nothing
            pTSProcessor = New TSProcessor
            ' Feature field that links to the time series table; HYDROID when the configuration
            ' leaves it blank.
            tsFromField = pApProgMgr.GetFunctionParam(ApConfig.ConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", "FromField", "", "")
            If tsFromField = "" Then tsFromField = "HYDROID"
            apLayers = New ApLayers
            Dim pApLayerFields As New ApFields

            ' The target layer needs an integer link field, while DISPFIELD is declared with the
            ' E_NOT flag as a double.
            pApField = pApLayerFields.Create(tsFromField, ApField.ApFieldMustExist.E_Yes, _
                esriFieldType.esriFieldTypeInteger, tsFromField, tsFromField, 10, 0)
            pApLayerFields.Add(pApField, pApField.TagName)
            pApField = pApLayerFields.Create(DispFieldName, ApField.ApFieldMustExist.E_NOT, _
                esriFieldType.esriFieldTypeDouble, DispFieldName, DispFieldName, 12, 4)
            pApLayerFields.Add(pApField, pApField.TagName)
          
            ' The target layer's tag comes from the processor's E_TSDISPLAY constant, and the
            ' layer cannot be created here, so it must already exist.
            pApLayer = apLayers.Create(pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSDISPLAY), True, _
               ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanNotCreate, _
               pApLayerFields, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, _
               False, TSDispLayerName)
            pApLayer.Desc = "Target Layer"
            apLayers.Add(pApLayer, pApLayer.TagName)
            ' The time series table requires integer FEATUREID and VARID, date TSTIME and double
            ' TSVALUE fields.
            pApLayer = apLayers.Create("TSTABLE", True, ApLayer.ApLayerType.TableLayer) 'The name of the section in our configuration xml file.
            pApLayerFields = pApLayer.Fields
            pApField = pApLayerFields.Create("FEATUREID", ApField.ApFieldMustExist.E_Yes, _
                     esriFieldType.esriFieldTypeInteger)

            pApLayerFields.Add(pApField, pApField.TagName)
            pApField = pApLayerFields.Create("VARID", ApField.ApFieldMustExist.E_Yes, _
                     esriFieldType.esriFieldTypeInteger)

            pApLayerFields.Add(pApField, pApField.TagName)
            pApField = pApLayerFields.Create("TSTIME", ApField.ApFieldMustExist.E_Yes, _
                     esriFieldType.esriFieldTypeDate)
            pApLayerFields.Add(pApField, pApField.TagName)

            pApField = pApLayerFields.Create("TSVALUE", ApField.ApFieldMustExist.E_Yes, _
                      esriFieldType.esriFieldTypeDouble)

            pApLayerFields.Add(pApField, pApField.TagName)
            apLayers.Add(pApLayer, pApLayer.TagName)
            ' The variable definition table maps HYDROID to VARNAME. It is flagged AllowNull and
            ' ForInput.
            pApLayer = apLayers.Create("VariableDefinition", True, ApLayer.ApLayerType.TableLayer) 'The name of the section in our configuration xml file.
            pApLayer.AllowNull = True
            pApLayer.ForInput = True
            pApLayerFields = pApLayer.Fields
            pApField = pApLayerFields.Create("HYDROID", ApField.ApFieldMustExist.E_Yes, _
                                           esriFieldType.esriFieldTypeInteger)

            pApLayerFields.Add(pApField, pApField.TagName)
            pApField = pApLayerFields.Create("VARNAME", ApField.ApFieldMustExist.E_Yes, _
                                            esriFieldType.esriFieldTypeString)
            pApLayerFields.Add(pApField, pApField.TagName)
            apLayers.Add(pApLayer, pApLayer.TagName)
            ' Verify level: a numeric value below 2 is used as is, so "0" gives 0 and "-3" gives
            ' -3. Anything else, such as "5" or "abc", leaves 1.
            Dim verify As String = pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", "Verify", "", "")
            Dim iverify As Integer = 1
            If IsNumeric(verify) Then
                If CDbl(verify) < 2 Then iverify = CInt(verify)
            End If
            ' This collection carries the dialog title, help file and topic, verify level, focus
            ' map name and config node for GetApLayersByCollection.
            pCollection = New dCollection
            Dim pMap As IMap
            Dim sMapName As String
            pMap = m_pMxDoc.FocusMap
            sMapName = pApProgMgr.GetElementName(pMap)
            pCollection.Add(m_caption, pApProgMgr.GetResString(ApKeyConstants.E_Title))
            sValue = pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", pApProgMgr.GetResString(ApKeyConstants.E_HelpTopic), "", "")
            ' An empty help topic falls back to the caption "Display Time Series" before
            ' ConstructHelpTopic formats it.
            sValue = CStr(IIf(sValue = "", m_caption, sValue))
            sValue = ApConfigBasic.ConstructHelpTopic(sValue)
            pCollection.Add(ApConfigTSMgr.helpFileName, pApProgMgr.GetResString(ApKeyConstants.E_HelpFileName))
            pCollection.Add(sValue, pApProgMgr.GetResString(ApKeyConstants.E_HelpTopic))
            pCollection.Add(iverify, pApProgMgr.GetResString(ApKeyConstants.E_Verify))
            pCollection.Add(sMapName, pApProgMgr.GetResString(ApKeyConstants.E_MapName))
            pCollection.Add(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), pApProgMgr.GetResString(ApKeyConstants.E_ConfigNodeName))

            ' The result collection holds the chosen layers under the FrameWorkReturns.ApLayers
            ' key; if that is absent, the error is read from key "1" further down.
            ApRslts = pApProgMgr.GetApLayersByCollection(apLayers, pCollection)
            apLayers = CType(ApRslts.GetValue(CStr(ApConfigWork.FrameWorkReturns.ApLayers)), ApLayers)
            If Not apLayers Is Nothing Then
                If apLayers.Count = 0 Then Return


                pTSTable = CType(apLayers.GetApLayerByTagName("TSTABLE"), ApLayer)
                If Not pTSTable Is Nothing Then
                    ' If the table has no dataset, the table name comes from configuration,
                    ' defaulting to TIMESERIES, and no workspace is taken from it. Otherwise the
                    ' base name of the dataset is used.
                    pDs = CType(pTSTable.pTable, IDataset)
                    If pDs Is Nothing Then
                        tsToTable = pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TIMESERIESTABLE), "", "")
                        tsToTable = CStr(IIf(tsToTable = "", "TIMESERIES", tsToTable))
                    Else
                        tsToTable = pApProgMgr.pUtils.GetLayerBaseName(pDs.Name)
                    End If
                    If Not pDs Is Nothing Then
                        pTSworkspace = pDs.Workspace
                    End If
                End If


                pVarDefTable = CType(apLayers.GetApLayerByTagName("VariableDefinition"), ApLayer)
                LinkFieldE = New TSLinkField
                tsFromField = CStr(IIf(tsFromField = "", "HYDROID", tsFromField))
                ' tsToField has not been assigned by this point, so the link always targets
                ' FEATUREID.
                tsToField = CStr(IIf(tsToField = "", "FEATUREID", tsToField))
                LinkFieldE.FromField = tsFromField
                LinkFieldE.ToField = tsToField
                LinkFieldE.ToTable = tsToTable
                sTSvarIDFieldName = pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVARIDFIELD), "", "")
                sTSFieldName = pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSTIMEFIELD), "", "")
                sTSvalueFieldName = pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVALUEFIELD), "", "")
                sTSvarIDVarDefFieldName = pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVARIDVARDEFFIELD), "", "")
                ' Blank configured field names fall back to VARID, TSTIME, TSVALUE and HYDROID,
                ' which match the fields required above.
                sTSvarIDFieldName = CStr(IIf(sTSvarIDFieldName = "", "VARID", sTSvarIDFieldName))
                sTSFieldName = CStr(IIf(sTSFieldName = "", "TSTIME", sTSFieldName))
                sTSvalueFieldName = CStr(IIf(sTSvalueFieldName = "", "TSVALUE", sTSvalueFieldName))
                sTSvarIDVarDefFieldName = CStr(IIf(sTSvarIDVarDefFieldName = "", "HYDROID", sTSvarIDVarDefFieldName))
                NumberFormat = pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_NUMBERFORMAT), "", "")
                ' Non-numeric margins fall back to 1.05 horizontally and 1.5 for the top. For
                ' example, "1.2" gives 1.2 and "" gives 1.05.
                ValueRange1 = pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_XMARGIN), "", "")
                If IsNumeric(ValueRange1) Then
                    MapMargin = CSng(ValueRange1)
                Else
                    MapMargin = 1.05F
                End If
                ValueRange2 = pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_YMARGIN), "", "")
                If IsNumeric(ValueRange2) Then
                    MapTopVerticalMargin = CSng(ValueRange2)
                Else
                    MapTopVerticalMargin = CType(1.5, Single)
                End If
                ColorRampAlgorithm = pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_COLORRAMPALGORITHM), "", "")

                ' One keyed collection holds every argument for both TSProcessor.Init and
                ' frmTimeSteps.Init, so keys must match the processor's parameter constants.
                argsArray = New dCollection
                pTSDispLayer = CType(apLayers.GetApLayerByTagName(pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSDISPLAY)), ApLayer)
                If Not pTSDispLayer Is Nothing Then
                    pWorkSpaceTS = CType(CType(pTSDispLayer.pLayer, IFeatureLayer).FeatureClass, IDataset).Workspace
                    ' The time series table is looked up by name in the display layer's workspace.
                    ' If it is not found there, the user is told and the command stops.
                    If pApProgMgr.pUtils.OpenTable(pWorkSpaceTS, LinkFieldE.ToTable, "") Is Nothing Then
                        MsgBox("TimeSeries table " & LinkFieldE.ToTable & " must be located in the same database as the input display layer.", , m_caption)
                        Return
                    End If
                End If
                bIsFGdb = False
                ' When the table gave no workspace, the display layer's workspace is used for the
                ' file geodatabase test.
                If pTSworkspace Is Nothing Then pTSworkspace = pWorkSpaceTS
                ' A local database whose path lacks ".MDB" in any case counts as a file
                ' geodatabase. "C:\data\h.gdb" gives True and "C:\data\h.mdb" gives False.
                If Not pTSworkspace Is Nothing AndAlso pTSworkspace.Type = esriWorkspaceType.esriLocalDatabaseWorkspace _
                        AndAlso InStr(UCase(pTSworkspace.PathName), ".MDB") = 0 Then
                    bIsFGdb = True
                End If
                ValueRange = pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_LineSize), "", "")
                ' Line and point sizes are added only when numeric, so the processor must cope
                ' with their keys being absent.
                If IsNumeric(ValueRange) Then
                    argsArray.Add(ValueRange, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_LineSize))
                End If
                ValueRange = pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_PointSize), "", "")
                If IsNumeric(ValueRange) Then
                    argsArray.Add(ValueRange, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_PointSize))
                End If
                argsArray.Add(pTSDispLayer, pApProgMgr.GetResString(ApKeyConstants.E_LayerNode))
                argsArray.Add(DispFieldName, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_DISPFIELD))
                argsArray.Add(LinkFieldE, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_LINKFIELD))
                argsArray.Add(pTSTable, "TSTABLE")
                argsArray.Add(pVarDefTable, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVARIABLEDEFINITIONTABLE))
                argsArray.Add(sTSvarIDFieldName, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVARIDFIELD))
                argsArray.Add(sTSvarIDVarDefFieldName, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVARIDVARDEFFIELD))
                argsArray.Add("VARNAME", pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVARNAMEFIELD))
                argsArray.Add(sTSFieldName, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSTIMEFIELD))
                argsArray.Add(sTSvalueFieldName, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_TSVALUEFIELD))
                argsArray.Add(MapMargin, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_XMARGIN))
                argsArray.Add(MapTopVerticalMargin, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_YMARGIN))
                argsArray.Add(NumberFormat, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_NUMBERFORMAT))
                argsArray.Add(ColorRampAlgorithm, pTSProcessor.GetParamConst(TSProcessor.ParameterConst.E_COLORRAMPALGORITHM))
                argsArray.Add(ApConfigTSMgr.helpFileName, pApProgMgr.GetResString(ApKeyConstants.E_HelpFileName))
                argsArray.Add(sValue, pApProgMgr.GetResString(ApKeyConstants.E_HelpTopic))
                pTSProcessor.ISFGDB = bIsFGdb
                'call it
                Dim initwell As Integer = pTSProcessor.Init(pApProgMgr, argsArray, True, m_caption)
                ' Time-step count: numeric values below 250 are used, so "48" gives 48. "300" or a
                ' non-numeric value gives 100.
                ValueRange = pApProgMgr.GetFunctionParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "TimeSeriesDisplay", "TSSTEPS", "", "")
                If IsNumeric(ValueRange) Then
                    If CDbl(ValueRange) < 250 Then ' no more than 250 distinct time steps
                        iTimeSteps = CInt(ValueRange)
                    Else
                        iTimeSteps = 100
                    End If
                Else
                    iTimeSteps = 100
                End If
                ' The step count is set before the form initialises, whatever Init returned.
                pTSProcessor.TSTblSteps = CShort(iTimeSteps)
                If initwell = 0 Then 'load the form
                    timeStepForm = New frmTimeSteps

                    ' The form receives the same processor and arguments plus the raw time series
                    ' table, and is shown only if its own Init returns 0.
                    initwell = timeStepForm.Init(pTSProcessor, argsArray, pTSTable.pTable)
                    If initwell = 0 Then
                        timeStepForm.Show()
                    End If

                End If
            Else
                Dim pError As ApError
                pError = CType(ApRslts.GetValue(CStr(1)), ApError)
                If Not pError Is Nothing Then
                    ' A cancellation from the framework is recognised by its message text equal to
                    ' the E_OperationCancelled code and is not reported.
                    If pError.Message <> CStr(ApConfigWork.ApErrors.E_OperationCancelled) Then
                        MsgBox(pError.ToString() & "No ApLayers Returned.", , m_caption)
                    End If
                End If

            End If
        Catch mue As Exception
            MsgBox(mue.ToString, , m_caption)
        End Try

    End Sub
End Class

End Namespace
