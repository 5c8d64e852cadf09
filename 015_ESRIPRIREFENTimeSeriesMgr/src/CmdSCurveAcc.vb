' An ArcMap command that accumulates the incremental time series of chosen drainage areas into
' S-curves. OnCreate enables it only inside ArcMap and keeps the document. OnClick checks that the
' framework and the ArcHydroTools.xml config are loaded and that the document is saved.
' AccumulateSCurve then describes four layers by tag and required fields and lets the framework's
' layer form resolve them in the focus map. It shows frmSCurveAcc to pick the source and target
' types and the date range, then passes the layers and those choices to
' ArcHydroOp.AccumulateSCurve and shows the result string.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework

Namespace ESRI.PRIREFEN.TimeSeriesMgr
''' <summary>
''' Accumulates the incremental time series of the chosen drainage areas into S-curves of the target type.
''' </summary>
<ComClass("d9f1a333-5ac5-497a-a64b-f2c47a32c65d", "024cbd48-a15e-4722-a18c-cd79ec634972", "c10a46dd-c3a4-41a3-868f-5f15b7268bfd")> _
<ProgId("ESRI.PRIREFEN.TimeSeriesMgr.CmdSCurveAcc")> _
Public Class CmdSCurveAcc
    Inherits BaseCommand

    ''' <summary>
    ''' These three GUIDs must equal the ones in the ComClass attribute, or the registered class and
    ''' its interfaces would not line up.
    ''' </summary>
    Public Const ClassId As String = "d9f1a333-5ac5-497a-a64b-f2c47a32c65d"
    Public Const InterfaceId As String = "024cbd48-a15e-4722-a18c-cd79ec634972"
    Public Const EventsId As String = "c10a46dd-c3a4-41a3-868f-5f15b7268bfd"

    Private m_pApp As IApplication
    Private m_pMxDoc As IMxDocument
    Private Const K_FUNCTIONNAME As String = "TimeSeriesDisplay"

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs at COM registration and puts the class in ArcMap's command category, so it can be added
    ''' to a toolbar.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        MxCommands.Register(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub

    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        MxCommands.Unregister(String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID))
    End Sub
#End Region

    Public Sub New()
        MyBase.New()
        m_category = "TimeSeries Management Tools"
        m_caption = "Accumulate SCurve"
        m_message = m_caption
        m_toolTip = "Accumulate incremental time series into SCurves"
        m_name = Me.GetType().Name
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_pApp = hook
            ' Only an ArcMap host enables the command. Any other host leaves it disabled and
            ' m_pMxDoc Nothing.
            m_enabled = TypeOf hook Is IMxApplication
            If m_enabled Then m_pMxDoc = m_pApp.Document
        End If
    End Sub

    Public Overrides Sub OnClick()
        ' The order matters: the framework must be present before the config can load into it, and
        ' only then is the saved-document check made.
        If Not ApConfig.ApFrameworkLoaded(m_pApp, False, Me.GetType.ToString()) Then Return
        If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
            ' The current debug level is passed in because initConfig overwrites ProgDebugLevel
            ' with this argument.
            ApConfig.initConfig("ArcHydroTools.xml", True, "Ap", ApConfigBasic.ProgDebugLevel)
        End If
        If Not ApConfigWork.apProgMgr.pUtils.IsDocumentSaved(m_pApp, , m_caption) Then Return
        AccumulateSCurve()
    End Sub

    ' Layer form, then frmSCurveAcc, then 002's accumulation on the form's types and dates.
    Private Sub AccumulateSCurve()
        Dim pUIDWork As UID = New UIDClass()
        pUIDWork.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
        ' The extension is looked up again here instead of using the cached manager. Nothing shows
        ' a message and ends.
        Dim docExt As ApProgworkMgr = m_pApp.FindExtensionByCLSID(pUIDWork)
        Dim frmAcc As frmSCurveAcc = Nothing
        Try
            If docExt Is Nothing Then
                MsgBox("ApFramework is not loaded.", , m_caption)
                Return
            End If
            Dim pTSProcessor As New TSProcessor
            Dim sConfigNodeName As String = ApConfigWork.GetConfigNodeName("ArcHydroTools.xml")

            ' The accumulation reads each field by its tag.
            Dim pLayers As New ApLayers
            ' Required drainage-area feature layer of any geometry, simple features only, that
            ' must carry an integer HYDROID.
            Dim pApLayer As ApLayer = pLayers.Create(pTSProcessor.LN_DRAINAGEAREA, True, ApLayer.ApLayerType.FeatureLayer, 0, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, False, "Subwatershed")
            AddFields(pApLayer, "HYDROID", esriFieldType.esriFieldTypeInteger)
            pLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = pLayers.Create(pTSProcessor.LN_TIMESERIES, True, ApLayer.ApLayerType.TableLayer)
            AddFields(pApLayer, "FEATUREID", esriFieldType.esriFieldTypeInteger, "VARID", esriFieldType.esriFieldTypeInteger, "TSTIME", esriFieldType.esriFieldTypeDate,
                      "TSVALUE", esriFieldType.esriFieldTypeDouble, "TSTIME_DBL", esriFieldType.esriFieldTypeDouble)
            pLayers.Add(pApLayer, pApLayer.TagName)
            ' The S-curve output is not required and may be created or appended to, so the layer
            ' form can accept a new table name for it.
            pApLayer = pLayers.Create(pTSProcessor.LN_TSSCurveAcc, False, ApLayer.ApLayerType.TableLayer, ApLayer.ApLayerCreation.E_CanCreateOrAppend)
            AddFields(pApLayer, "FEATUREID", esriFieldType.esriFieldTypeInteger, "VARID", esriFieldType.esriFieldTypeInteger, "TSTIME", esriFieldType.esriFieldTypeDate,
                      "TSVALUE", esriFieldType.esriFieldTypeDouble)
            pLayers.Add(pApLayer, pApLayer.TagName)
            pApLayer = pLayers.Create(pTSProcessor.LN_VARIABLEDEFINITION, True, ApLayer.ApLayerType.TableLayer)
            AddFields(pApLayer, "HYDROID", esriFieldType.esriFieldTypeInteger, "TIMESTEP", esriFieldType.esriFieldTypeInteger, "TIMEUNITS", esriFieldType.esriFieldTypeString,
                      "DATATYPE", esriFieldType.esriFieldTypeInteger)
            pLayers.Add(pApLayer, pApLayer.TagName)

            ' Each key is the framework's resource string for an ApKeyConstants value, not the
            ' enum value itself.
            Dim colLayersByType As New ApFramework.dCollection
            colLayersByType.Add(m_caption, docExt.GetResString(ApConfigWork.ApKeyConstants.E_Title))
            ' The help topic comes from the TimeSeriesDisplay function entry of the config node.
            ' When it is empty, the caption is used instead.
            Dim sHelpTopic As String = docExt.GetFunctionParam(sConfigNodeName, K_FUNCTIONNAME, docExt.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic), "", "")
            sHelpTopic = ApConfigBasic.ConstructHelpTopic(IIf(sHelpTopic = "", m_caption, sHelpTopic))
            colLayersByType.Add(ApConfigTSMgr.helpFileName, docExt.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName))
            colLayersByType.Add(sHelpTopic, docExt.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))
            colLayersByType.Add(1, docExt.GetResString(ApConfigWork.ApKeyConstants.E_LayerType))
            colLayersByType.Add(docExt.GetElementName(m_pMxDoc.FocusMap), docExt.GetResString(ApConfigWork.ApKeyConstants.E_MapName))
            colLayersByType.Add(sConfigNodeName, docExt.GetResString(ApConfigWork.ApKeyConstants.E_ConfigNodeName))

            ' GetValue(0) holds the resolved layers. Nothing or an empty set means the form was
            ' cancelled or failed, and the command ends without a message.
            Dim pGFTLayers As ApLayers = docExt.GetApLayersByCollection(pLayers, colLayersByType).GetValue(0)
            If pGFTLayers Is Nothing OrElse pGFTLayers.Count = 0 Then Return

            ' The processor is set up before the form, because initForm receives it together with
            ' the resolved layers.
            pTSProcessor.initFrameworkOnly(docExt)
            frmAcc = New frmSCurveAcc
            frmAcc.initForm(pGFTLayers, pTSProcessor)
            frmAcc.ShowDialog()
            If frmAcc.bCancelled Then Return

            ' The accumulation takes the drainage areas under the tag Subwatershed.
            pGFTLayers.GetApLayerByTagName(pTSProcessor.LN_DRAINAGEAREA).TagName = "Subwatershed"
            Dim sErrMsg As String = ""
            ' By this point the drainage areas have been retagged Subwatershed, the tag the
            ' accumulation reads. The form supplies the date range and the source (S) and target
            ' (T) type ids.
            Dim sResult As String = ESRI.PRIREFEN.ApHydro.ArcHydroOp.AccumulateSCurve(pGFTLayers, frmAcc.StartDate, frmAcc.EndDate, frmAcc.TSTypeID_S,
                                                                                    frmAcc.TSTypeID_T, ApConfigBasic.ProgDebugLevel, Nothing, Nothing, sErrMsg)
            MsgBox(sResult, , m_caption)
        Catch ex As Exception
            ' An exception is only logged, and the user sees no message.
            ApConfigBasic.write2Log("AccumulateSCurve " & ex.ToString)
        Finally
            ' Runs on every path, including the early returns, so the dialog is always disposed
            ' once created.
            If Not frmAcc Is Nothing Then frmAcc.Dispose()
        End Try
    End Sub

    ' Adds the fields given as tag and type pairs, each required.
    Private Shared Sub AddFields(ByVal pApLayer As ApLayer, ByVal ParamArray tagsAndTypes() As Object)
        ' Arguments come in pairs: a tag at each even index and its esriFieldType after it. For
        ' example, "HYDROID", Integer adds one required field, so the array length must be even.
        For i As Integer = 0 To tagsAndTypes.Length - 1 Step 2
            pApLayer.Fields.Add(pApLayer.Fields.Create(CStr(tagsAndTypes(i)), ApField.ApFieldMustExist.E_Yes, CType(tagsAndTypes(i + 1), esriFieldType)))
        Next
    End Sub

End Class

End Namespace
