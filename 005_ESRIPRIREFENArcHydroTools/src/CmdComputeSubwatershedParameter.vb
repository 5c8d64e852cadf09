' Adds an ArcMap command that computes per-subwatershed parameters from source layers and writes
' them as fields on a subwatershed feature layer. OnCreate enables the command only inside ArcMap
' and loads the tool configuration XML. OnClick loads the configuration again if needed, caches
' the document, focus map and program manager extension, then hands control to GetWSHParamsG. That
' function reads the parameter list from the configuration, lets the user pick parameters,
' resolves the target layer and each source layer through the program manager, and calls a
' geoprocessing tool once per required parameter. GetAssociatedApLayer maps a field's APLAYER
' setting to a resolved layer.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools
Imports ApConfig = ESRI.PRIREFEN.ApHydro.ApConfig
Imports ESRI.PRIREFEN.ApHydro
''' <summary>
''' COM-visible command class; the GUID here matches ClassId and is the CLSID under which the
''' registration functions below record the ArcMap command category.
''' </summary>
<Guid("21420b59-77e6-4d84-aff1-b73996a09229")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class CmdComputeSubwatershedParameter
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM, and adds this class to the ArcMap commands
    ''' component category so ArcMap can list it as a command.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    ''' <summary>
    ''' Counterpart of RegisterFunction, run on COM unregistration, which removes the class from the
    ''' same category.
    ''' </summary>
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

#Region "ArcGIS Component Category Registrar generated code"
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are literal braces in String.Format, so the key reads
        ' HKEY_CLASSES_ROOT\CLSID\{guid}, with the GUID wrapped in braces as the registry expects.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Uses the same key format as registration, so unregistration removes exactly the entry that
    ''' registration added.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

#Region "Variables"
    ''' <summary>
    ''' Set on each click in OnClick; GetWSHParamsG reads the document again before building its
    ''' input collections, and Finally uses it to refresh the active view.
    ''' </summary>
    Public m_pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    ''' <summary>
    ''' Focus map cached at click time; it is passed to custom operations under the "MAP" key, and
    ''' in Finally it raises SelectionChanged.
    ''' </summary>
    Public m_pMap As ESRI.ArcGIS.Carto.IMap
    ''' <summary>
    ''' Found by class id in OnClick; when the extension is absent this stays Nothing and
    ''' GetWSHParamsG skips all of its work.
    ''' </summary>
    Public m_pProgmgr As ApProgworkMgr

    ''' <summary>
    ''' Help topic passed to the layer picker dialogs; built from configuration, with the caption as
    ''' fallback, and always ending in ".htm".
    ''' </summary>
    Private m_sHelpTopic As String
    ''' <summary>
    ''' Scratch string reused for configuration values, CUSTOPNAME lookups and the final summary
    ''' message.
    ''' </summary>
    Private s As String

    ' FOR HELP
    Public K_FUNCTIONNAME As String = "WshParams"

#End Region
    ''' <summary>
    ''' Same value as the Guid attribute on the class; InterfaceId and EventsId are declared beside
    ''' it.
    ''' </summary>
    Public Const ClassId As String = "21420b59-77e6-4d84-aff1-b73996a09229"
    Public Const InterfaceId As String = "ff95b0b0-92c1-489c-9dc1-a41e8eb17ae5"
    Public Const EventsId As String = "a4dc2f88-9ac1-48db-b657-cafb2b32192f"

    'A reference to the application
    Private m_application As ESRI.ArcGIS.Framework.IApplication

    '''<summary>
    ''' Implements the Constructor for the Class.
    '''</summary>
    Public Sub New()
        ' Sets the BaseCommand texts shown by ArcMap; any exception is only traced, so
        ' construction never fails.
        Try
            MyBase.m_category = "ESRI.PRIREFEN.WSHPTools" 'localizable text
            MyBase.m_caption = "Compute Subwatershed Parameters" 'localizable text
            MyBase.m_message = "Compute Subwatershed Parameters" 'localizable text
            MyBase.m_toolTip = "Compute Subwatershed Parameters" 'localizable text
            ' The command name is the runtime type name, so it follows the class name.
            MyBase.m_name = Me.GetType.Name
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' Without a hook the command keeps its default state, and m_application stays Nothing.
        If hook Is Nothing Then
            Return
        End If

        ' The hook is kept as IApplication for the document, extension lookup and configuration
        ' loading done later.
        m_application = CType(hook, ESRI.ArcGIS.Framework.IApplication)

        'Disable if it is not ArcMap
        If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
            m_enabled = True
        Else
            m_enabled = False
        End If
        ' Loads the configuration only if it is not already loaded, so a second command instance
        ' shares the first one's settings instead of reinitialising them.
        If m_enabled = True Then
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Occurs when this command is clicked
    ''' </summary>
    Public Overrides Sub OnClick()
        ' Exceptions from setup are caught here and shown to the user.
        Try
            ' make sure the configuration xml file is loaded.
            If ApConfig.XMLLoaded("ArcHydroTools.xml") = False Then
                ' Checked again on click because OnCreate loads the configuration only when the
                ' hook is an ArcMap application.
                ApConfig.init(m_application, "ArcHydroTools.xml", True, "ApR", "")
            End If
            ' Bit 2 of the debug level turns on this trace; for example, level 3 (binary 11) logs
            ' it, while level 4 (binary 100) does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then
                ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"), False, -1, True, "", Nothing)
            End If
            ' get inputs if required and run
            m_pMxDoc = m_application.Document
            ' The focus map is taken at click time, so the command works on whichever data frame
            ' is active when it is clicked.
            m_pMap = m_pMxDoc.FocusMap
            ' get the program manager
            Dim pUID As New ESRI.ArcGIS.esriSystem.UID
            pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            ' Returns Nothing when the extension is not loaded; GetWSHParamsG checks for that
            ' before doing any work.
            m_pProgmgr = m_application.FindExtensionByCLSID(pUID)
            ' The configuration node name selects which section of the XML the parameters are read
            ' from; the return code is not used here.
            GetWSHParamsG(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"))
        Catch ex As Exception
            MsgBox("OnClick:" & ex.Message, MsgBoxStyle.OkOnly, m_caption)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 1 on cancellation or on a setup failure, and 0 after a completed run or when no
    ''' selected parameter can be computed. The steps run in this order: check Spatial Analyst, read
    ''' options, pick parameters, resolve the target layer, expand related parameters, resolve
    ''' source layers, build the WshParam list, check the selection, then run the geoprocessing tool
    ''' for each parameter.
    ''' </summary>
    Public Function GetWSHParamsG(ByVal sConfigNodeName As String) As Short

        Dim pCursor As ESRI.ArcGIS.Framework.MouseCursor
        Dim bSAOK As Boolean, bSALoaded As Boolean
        Dim pWshParams As dCollection
        Dim iRet As Short, sMsg As String
        Dim pWshpParamOption As ExtractParams
        Dim pFormSelect As FormSelectParameters
        Dim pApLayer As ApLayer
        Dim pApLayers As ApLayers
        Dim psAllFields As ApFields, psReqFields As ApFields
        Dim pApFld As ApField
        Dim pFeatLayer As ESRI.ArcGIS.Carto.IFeatureLayer = Nothing
        Dim pFeatClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pSelSet As ESRI.ArcGIS.Geodatabase.ISelectionSet = Nothing
        Dim pParamaters As New ESRI.PRIREFEN.ApFramework.dCollection
        Dim pAordC As Long
        Dim pOp As ESRI.PRIREFEN.WshpTools.IWSHParamOp
        Dim pGeoDS As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pRaster As ESRI.ArcGIS.Geodatabase.IRaster
        Dim pRasterEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        Dim pRasterLayer As ESRI.ArcGIS.Carto.IRasterLayer
        Dim pRasterProp As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
        Dim pCellSize As Double
        Dim pWksp As ESRI.ArcGIS.Geodatabase.IWorkspace

        Dim pAttField As ApField
        Dim pNode As System.Xml.XmlNode
        Dim sCompMethod As String
        Dim sApLayerName As String
        Dim pCllAddParams As dCollection
        Dim pAttr As System.Xml.XmlAttribute
        Dim pAtts As System.Xml.XmlNamedNodeMap
        Dim oAddParam As Object
        Dim pAddApLayer As ApLayer
        Dim pAddApLayers As ApLayers
        Dim pSoureApLayer As ApLayer
        Dim pSouceApLayer As ApLayer
        Dim pFoundApLayer As ApLayer
        Dim pWshParam As WshParam
        Dim pWshpEnv As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
        Dim bClearEditSession As Boolean
        Dim bSuccessful As Boolean

        ' True when the target layer has a selection and False when every feature is processed;
        ' passed to each ExecuteGPTool call.
        Dim output As Object = True
        ' flag1 collects per-parameter timing lines for the success message; flag2 is cleared
        ' before each tool call and its text is appended after that call.
        Dim flag1 As String = ""
        Dim flag2 As String = ""
        Dim pTrackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel
        Dim pProgressDialog2 As ESRI.ArcGIS.Framework.IProgressDialog2
        Dim sRasterName As String

        Dim pReqApField As ApField

        Try
            ' The GP utilities object is used in Finally to clean up the edit session on both the
            ' success and the failure path.
            pWshpEnv = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()
            ' +++ start time tracking +++
            pCursor = New ESRI.ArcGIS.Framework.MouseCursor
            ' The cursor is changed for the duration of the run and set back in Finally.
            pCursor.SetCursor(2)
            ' With no program manager the whole body is skipped; bSuccessful is still False, so
            ' the user sees "... completed with errors." followed by an empty message, and the
            ' function returns 0.
            If Not m_pProgmgr Is Nothing Then
                ' bSAOK decides which message is shown: the longer one also tells the user where
                ' to turn the extension on.
                If m_pProgmgr.pUtils.IsExtensionLoadedByName(m_application, "Spatial Analyst", bSAOK, bSALoaded) = False Then
                    If bSAOK Then
                        sMsg = "Spatial Analyst is required for this operation." + vbCrLf + _
                               "Please check on the Spatial Analyst Extention." + vbCrLf + _
                               "Goto: Tools->Extensions->Spatial Analyst"
                    Else
                        sMsg = "Spatial Analyst is required for this operation."
                    End If
                    MsgBox(sMsg)
                    GetWSHParamsG = 1
                    Exit Function
                End If
                pWshpParamOption = New ExtractParams
                ' Reads the ignore-NoData option from the WshParams function node using the
                ' option's configured key.
                s = m_pProgmgr.GetFunctionParam(sConfigNodeName, "WshParams", pWshpParamOption.GetConst(ExtractParams.E_Const.IGNORENODATA), "", "")
                ' Any value other than "0" turns the option on. For example, "" gives True and " 0
                ' " gives False, because the value is trimmed first.
                pWshpParamOption.bIgnoreNoData = IIf(Trim(s) = "0", False, True)
                s = m_pProgmgr.GetFunctionParam(sConfigNodeName, "WshParams", pWshpParamOption.GetConst(ExtractParams.E_Const.PARAMDELIMITER), "", "")
                ' The delimiter is stored unchanged and later passed to custom operations as
                ' PARAMDELIMITER.
                pWshpParamOption.sWshParamDelimiter = s

                ' Selects the ApFields element whose TagName is 'ApFields' under WshParams;
                ' without it nothing can be offered, so the function ends with 1.
                pNode = m_pProgmgr.GetFunctionParamNode(sConfigNodeName, "WshParams", "ApFields[@TagName='ApFields']", "", "")
                If Not pNode Is Nothing Then
                    psReqFields = m_pProgmgr.GetApFields(pNode)
                Else
                    MsgBox("Parameters not defined in the XML.", MsgBoxStyle.OkOnly, m_caption)
                    GetWSHParamsG = 1
                    Exit Function
                End If

                ' Only fields whose CUSTOPNAME names the GPTOOLOP operation are offered.
                ' Additional params are parsed as "key=value" pairs separated by ";", and the
                ' comparison ignores case and surrounding spaces.
                Dim pWshOpFields As New ApFields
                For Each pApFld In psReqFields.Values
                    pCllAddParams = pApFld.GetAdditionalParams("", ";", "=", False)
                    If Not pCllAddParams Is Nothing Then
                        s = pCllAddParams.GetValueString("CUSTOPNAME", "")
                        If Trim(UCase(s)) = "ESRI.PRIREFEN.WSHPTOOLS.GPTOOLOP" Then
                            pWshOpFields.Add(pApFld, pApFld.TagName)
                        End If
                    End If
                Next
                ' The form is a local variable and so always Nothing here; each call shows a fresh
                ' dialog.
                If pFormSelect Is Nothing Then
                    pFormSelect = New FormSelectParameters
                End If
                ' The dialog is filled only with the filtered fields.
                pFormSelect.init(pWshOpFields, 0, False)
                pFormSelect.ShowDialog()
                ' Cancelling the dialog ends the command with 1 before any layer is requested.
                If pFormSelect.bCancelled Then
                    GetWSHParamsG = 1
                    pFormSelect.Close()
                    Exit Function
                Else
                    ' The dialog's collection replaces the configured list, and its Required flags
                    ' mark which parameters the user picked.
                    psReqFields = pFormSelect.cApFields
                    pFormSelect.Close()
                End If

                ' Counts the picked fields for the status message; unpicked fields stay in the
                ' collection with Required False.
                Dim iSelCount As Integer = 0
                For Each pApFld In psReqFields.Values
                    If pApFld.Required = True Then iSelCount = iSelCount + 1
                Next
                m_pProgmgr.SetMsg(iSelCount & " parameter(s) selected.")
                ' Lets the status bar repaint before the layer picker dialog blocks.
                System.Windows.Forms.Application.DoEvents()

                ' AdditionalFields is optional; when it exists, its fields are forced to Required
                ' with AllowNull 1 and added to the target layer so they are created or checked
                ' together with the picked fields.
                pNode = m_pProgmgr.GetFunctionParamNode(sConfigNodeName, "WshParams", "ApFields[@TagName='AdditionalFields']", "", "")
                If Not pNode Is Nothing Then
                    psAllFields = m_pProgmgr.GetApFields(pNode)
                End If
                pApLayers = New ApLayers
                ' Describes the target feature layer tagged "Subwatershed", carrying the picked
                ' fields; the picker resolves it to a real layer later.
                pApLayer = pApLayers.Create("Subwatershed", True, ApLayer.ApLayerType.eFeatureLayer, ApLayer.ApLayerCreation.eDefaultLayer, psReqFields, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, False)
                If Not pApLayer Is Nothing Then
                    If Not psAllFields Is Nothing Then
                        If psAllFields.Count > 0 Then
                            For Each pApFld In psAllFields.Values
                                pApFld.Required = True
                                pApFld.AllowNull = 1
                                pApLayer.Fields.Add(pApFld, pApFld.TagName)
                            Next
                        End If
                    End If
                End If

                'collect the derived parameters of the selected parameters
                Dim pDerivedApFields As New ApFields
                ' For each picked field with a non-empty DerivedParams layer, the field gets
                ' MustExist 2 and every derived field is set to Required, AllowNull 1 and
                ' MustExist 3, then collected so it can be added to the target layer.
                Dim pDerivedLayerFields As ApFields
                For Each pApFld In psReqFields.Values
                    pDerivedLayerFields = Nothing
                    If pApFld.Required = True Then
                        If Not pApFld.ApLayers Is Nothing Then
                            If Not pApFld.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                                pDerivedLayerFields = pApFld.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                                If Not pDerivedLayerFields Is Nothing Then
                                    If pDerivedLayerFields.Count > 0 Then
                                        pApFld.MustExist = 2
                                        For Each pAttField In pDerivedLayerFields.Values
                                            pAttField.Required = True
                                            pAttField.AllowNull = 1
                                            pAttField.MustExist = 3
                                            pDerivedApFields.Add(pAttField, pAttField.TagName)
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' Derived fields are added to the target layer after the additional fields.
                If pDerivedApFields.Count > 0 Then
                    For Each pApFld In pDerivedApFields.Values
                        pApLayer.Fields.Add(pApFld, pApFld.TagName)
                    Next
                End If

                pApLayers.Add(pApLayer, pApLayer.TagName)

                ' Input collection for the first layer picker, keyed by resource strings: banner,
                ' help file, help topic, input collection flag 0, map name and XML subname.
                pWshParams = New ESRI.PRIREFEN.ApFramework.dCollection
                m_pMxDoc = m_application.Document
                sMsg = m_pProgmgr.GetElementName(m_pMxDoc.FocusMap)
                pWshParams.Add(m_caption, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.eBannerTitle))
                ' Help topic lookup: the configured value, or the caption when it is empty, passed
                ' through ConstructHelpTopic.
                m_sHelpTopic = m_pProgmgr.GetFunctionParam(sConfigNodeName, K_FUNCTIONNAME, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.eHelpTopic), "", "")
                m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
                m_sHelpTopic = ApConfigBasic.ConstructHelpTopic(m_sHelpTopic)
                ' Ensures the extension: a topic "X" becomes "X.htm", while "X.htm" is left
                ' unchanged.
                If Not m_sHelpTopic.EndsWith(".htm") Then
                    m_sHelpTopic = m_sHelpTopic + ".htm"
                End If

                pWshParams.Add(ApConfigWSHP.HelpFileName, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.eHelpFileName))
                pWshParams.Add(m_sHelpTopic, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.eHelpTopic))
                pWshParams.Add(0, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.eInputCollection))
                pWshParams.Add(sMsg, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.eMapName))
                pWshParams.Add(sConfigNodeName, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.eXMLSubname))

                ' The first value of the returned collection is the resolved layer set; Nothing
                ' means the user cancelled or resolution failed, so the function returns 1.
                pApLayers = m_pProgmgr.GetApLayersByCollection(pApLayers, pWshParams).GetValue(0)
                If pApLayers Is Nothing Then
                    GetWSHParamsG = 1
                    Exit Function
                Else
                    ' The resolved target layer is kept in pApLayer for the rest of the run.
                    pApLayer = pApLayers.GetApLayerByTagName("Subwatershed")
                    If pApLayer Is Nothing Then
                        GetWSHParamsG = 1
                        Exit Function
                    End If
                End If
                ' Sets the busy cursor again after the picker dialog.
                If Not pCursor Is Nothing Then
                    pCursor.SetCursor(2)
                End If

                ' pReqApFields decides the processing order: related parameters are added first,
                ' then every remaining field of the picked list that is not derived.
                Dim pReqApFields As New ApFields
                m_pProgmgr.SetMsg("Getting related parameters....")
                ' For each picked field with a RelatedParams layer, each field it lists that is in
                ' the picked list is marked Required. That field's own RelatedParams fields are
                ' also marked Required and added first. For example, if A lists B and B lists C,
                ' then C is added, then B, and A is added later by the loop below.
                For Each pApFld In psReqFields.Values
                    If pApFld.Required = True Then
                        If Not pApFld.ApLayers Is Nothing Then
                            If Not pApFld.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then
                                pSoureApLayer = pApFld.ApLayers.GetApLayerByTagName("RelatedParams")
                                If Not pSoureApLayer Is Nothing Then
                                    For Each pReqApField In pSoureApLayer.Fields.Values
                                        Dim pSouceApFld As ApField = psReqFields.GetApFieldByTagName(pReqApField.TagName)
                                        If Not pSouceApFld Is Nothing Then
                                            If Not pSouceApFld.ApLayers Is Nothing Then
                                                pSouceApLayer = pSouceApFld.ApLayers.GetApLayerByTagName("RelatedParams")
                                                If Not pSouceApLayer Is Nothing Then
                                                    For Each pAttField In pSouceApLayer.Fields.Values
                                                        pApFld = psReqFields.GetApFieldByTagName(pAttField.TagName)

                                                        If Not pApFld Is Nothing Then
                                                            pApFld.Required = True
                                                            pReqApFields.Add(pApFld, pApFld.TagName)
                                                        End If
                                                    Next
                                                End If
                                            End If
                                            pSouceApFld.Required = True
                                            pReqApFields.Add(pSouceApFld, pSouceApFld.TagName)
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Next
                ' Adds every non-derived field, including unpicked ones with Required False; the
                ' later loops check Required before using a field.
                For Each pApFld In psReqFields.Values
                    If pDerivedApFields.GetApFieldByTagName(pApFld.TagName) Is Nothing Then
                        pReqApFields.Add(pApFld, pApFld.TagName)
                    End If
                Next

                '------------------------------------------
                ' add all related parameters to pApLayers
                '------------------------------------------
                pApLayers = New ApLayers

                ' Builds a second layer set with one source layer per required field, which is
                ' then resolved by a second picker call.
                For Each pReqApField In pReqApFields.Values
                    If pReqApField.Required = True Then

                        pCllAddParams = pReqApField.GetAdditionalParams("", ";", "=", False)
                        If Not pCllAddParams Is Nothing Then
                            s = pCllAddParams.GetValueString("COMPMETHOD", "")
                            ' Fields whose COMPMETHOD is not CUSTTYPE need a raster source. A
                            ' named APLAYER creates a raster layer of that name. A single
                            ' configured layer is used as input. Otherwise a user-chosen raster
                            ' layer is created under the field's tag.
                            If Trim(UCase(s)) <> "CUSTTYPE" Then
                                'custom operation type parameter do not need to be added to pApLayers.
                                'for all other paramter , do it
                                sApLayerName = pCllAddParams.GetValueString("APLAYER", "")
                                If sApLayerName <> "" Then
                                    pSoureApLayer = pApLayers.Create(sApLayerName, True, ApLayer.ApLayerType.eRasterLayer)
                                    pApLayers.Add(pSoureApLayer, pSoureApLayer.TagName)
                                Else
                                    If pReqApField.ApLayers Is Nothing Then
                                        'the layer may not be specified in the xml
                                    Else
                                        If pReqApField.ApLayers.Count = 1 Then
                                            pAddApLayers = pReqApField.ApLayers
                                            If Not pAddApLayers Is Nothing Then
                                                For Each pAddApLayer In pAddApLayers.Values
                                                    pAddApLayer.ForInput = True
                                                    pApLayers.Add(pAddApLayer, pAddApLayer.TagName)
                                                Next
                                            End If
                                        Else
                                            'used to figure out what to create.
                                            pSoureApLayer = pApLayers.Create(pReqApField.TagName, True, ApLayer.ApLayerType.eRasterLayer, ApLayer.ApLayerCreation.eUserCreateVariableLayers, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, True, True)
                                            ' Writes the chosen tag and layer type into the parsed
                                            ' collection for this field.
                                            pCllAddParams.SetValue(pReqApField.TagName, "APLAYER")
                                            pCllAddParams.SetValue("", "DATASET")
                                            pCllAddParams.SetValue("1", "LAYERTYPE")
                                            pApLayers.Add(pSoureApLayer, pSoureApLayer.TagName)
                                        End If
                                    End If
                                End If
                            Else
                                'for custom type param
                                pAddApLayers = pReqApField.ApLayers
                                If Not pAddApLayers Is Nothing Then
                                    For Each pAddApLayer In pAddApLayers.Values
                                        ' For custom-type fields, every configured layer except
                                        ' the RelatedParams and DerivedParams containers is a
                                        ' candidate input.
                                        If Trim(UCase(pAddApLayer.TagName)) <> Trim(UCase("RelatedParams")) And Trim(UCase(pAddApLayer.TagName)) <> Trim(UCase("DerivedParams")) Then
                                            Dim bforGlobal As Boolean = False
                                            pAtts = pAddApLayer.XMLNode.Attributes
                                            If pAtts Is Nothing = False Then
                                                For Each pAttr In pAtts
                                                    If Trim(UCase(pAttr.Name)) = "FORGLOBAL" Then
                                                        ' The IsNumeric check guards the numeric comparison,
                                                        ' so a value such as "yes" is ignored and "1" marks
                                                        ' the layer as global.
                                                        If IsNumeric(pAttr.InnerText) = True Then
                                                            If pAttr.InnerText = 1 Then
                                                                bforGlobal = True
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If

                                            'do not default the cancreate switch for layers from the for input property.
                                            If pAddApLayer.ForInput = False Then
                                                ' Layers not marked as inputs are set so the user
                                                ' may create them in the picker.
                                                pAddApLayer.CanCreate = ApLayer.ApLayerCreation.eUserCreateLayer
                                            End If
                                            ' Layers flagged FORGLOBAL=1 are left out of the
                                            ' picker set.
                                            If bforGlobal = False Then
                                                pApLayers.Add(pAddApLayer, pAddApLayer.TagName)
                                            End If
                                        End If
                                    Next
                                Else
                                    'the layer may not be specified in the xml
                                End If
                            End If
                        Else
                            ' Fields without additional params follow the same rule as the
                            ' non-custom branch: use their single layer, or create a user-chosen
                            ' raster named after the tag.
                            If pReqApField.ApLayers.Count = 1 Then
                                pAddApLayers = pReqApField.ApLayers
                                If Not pAddApLayers Is Nothing Then
                                    For Each pAddApLayer In pAddApLayers.Values
                                        pAddApLayer.ForInput = True
                                        pApLayers.Add(pAddApLayer, pAddApLayer.TagName)
                                    Next
                                End If
                            Else
                                pSoureApLayer = pApLayers.Create(pReqApField.TagName, True, ApLayer.ApLayerType.eRasterLayer, ApLayer.ApLayerCreation.eUserCreateVariableLayers, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, True, True)
                                ' Appends keys to the field's raw parameter string so that later
                                ' parsing finds APLAYER. For a field tagged Slope with an empty
                                ' string, the result is ";APLAYER=Slope;RASTER=Slope;LAYERTYPE=1".
                                pReqApField.AdditionalParams = pReqApField.AdditionalParams + ";APLAYER=" & pReqApField.TagName & ";RASTER=" & pReqApField.TagName & ";LAYERTYPE=1"
                                pApLayers.Add(pSoureApLayer, pSoureApLayer.TagName)
                            End If
                        End If
                    End If
                Next

                s = ""
                iRet = 0

                ' The second picker call is made only when some source layer is needed, and uses
                ' input collection flag 1 instead of 0.
                If pApLayers.Count > 0 Then
                    pWshParams = New ESRI.PRIREFEN.ApFramework.dCollection
                    m_pMxDoc = m_application.Document
                    sMsg = m_pProgmgr.GetElementName(m_pMxDoc.FocusMap)
                    pWshParams.Add(m_caption, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.eBannerTitle))
                    m_sHelpTopic = m_pProgmgr.GetFunctionParam(sConfigNodeName, K_FUNCTIONNAME, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.eHelpTopic), "", "")
                    m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
                    m_sHelpTopic = ApConfigBasic.ConstructHelpTopic(m_sHelpTopic)
                    If Not m_sHelpTopic.EndsWith(".htm") Then
                        m_sHelpTopic = m_sHelpTopic + ".htm"
                    End If

                    pWshParams.Add(ApConfigWSHP.HelpFileName, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.eHelpFileName))
                    pWshParams.Add(m_sHelpTopic, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.eHelpTopic))
                    pWshParams.Add(1, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.eInputCollection))
                    pWshParams.Add(sMsg, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.eMapName))
                    pWshParams.Add(sConfigNodeName, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.eXMLSubname))
                    pApLayers = m_pProgmgr.GetApLayersByCollection(pApLayers, pWshParams).GetValue(0)
                    pWshParams = Nothing

                    ' Nothing from the picker means the user cancelled, so the function returns 1.
                    If pApLayers Is Nothing Then
                        GetWSHParamsG = 1
                        Exit Function
                    Else
                        'if there is at least one raster layer ,select lowest  grid
                        pCellSize = 0
                        ' Finds the raster with the smallest mean cell width; 0 marks "none seen
                        ' yet". For example, rasters of 30 and 10 give pCellSize 10, and pRaster
                        ' is the 10 one.
                        For Each pSoureApLayer In pApLayers.Values
                            If pSoureApLayer.LayerType = ApLayer.ApLayerType.eRasterLayer Then
                                pRasterLayer = pSoureApLayer.pLayer
                                If Not pRasterLayer Is Nothing Then
                                    pGeoDS = pRasterLayer.Raster
                                    pRasterProp = pGeoDS
                                    If pCellSize = 0 Then
                                        pCellSize = pRasterProp.MeanCellSize.X
                                        pRaster = pGeoDS
                                    ElseIf pCellSize > pRasterProp.MeanCellSize.X Then
                                        pCellSize = pRasterProp.MeanCellSize.X
                                        pRaster = pGeoDS
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

                ' The target layer from the first picker must still be set before parameters are
                ' built.
                If pApLayer Is Nothing Then 'layer returned from multipick is nothing
                    GetWSHParamsG = 1
                    Exit Function
                End If

                '--------------------------------------
                For Each oAddParam In pParamaters.ReturnKeys()
                    If TypeOf pParamaters.GetValue(oAddParam) Is ApLayer Then

                        pSoureApLayer = pParamaters.GetValue(oAddParam)
                        If pSoureApLayer.pLayer Is Nothing Then
                            pFoundApLayer = pApLayers.GetApLayerByTagName(pSoureApLayer.TagName)
                            pParamaters.SetValue(pFoundApLayer, oAddParam)
                        End If

                    End If
                Next

                ' Copies each resolved layer or table from the picker set into the field's own
                ' layer descriptors, matched by tag, so the tool calls see real data through
                ' pApFld.ApLayers.
                For Each pApFld In pReqApFields.Values
                    If pApFld.Required = True Then
                        If Not pApFld.ApLayers Is Nothing Then
                            If pApFld.ApLayers.Count > 0 Then
                                pAddApLayers = pApFld.ApLayers
                                For Each pAddApLayer In pAddApLayers.Values
                                    pFoundApLayer = pApLayers.GetApLayerByTagName(pAddApLayer.TagName)
                                    If Not pFoundApLayer Is Nothing Then
                                        If Not pFoundApLayer.pLayer Is Nothing Then
                                            pAddApLayer.pLayer = pFoundApLayer.pLayer
                                        Else
                                            pAddApLayer.pTable = pFoundApLayer.pTable
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
                '--------------------------------------
                Dim bHasStandardParams As Boolean = False
                ' Each entry pairs a parameter name and method with a raster or custom operator,
                ' keyed by the WshParam's sKeys.
                pWshParams = New dCollection
                For Each pApFld In pReqApFields.Values
                    If pApFld.Required = True Then
                        m_pProgmgr.SetMsg("Processing parameter " & pApFld.Name)

                        Dim aExcludeList As List(Of String) = Nothing
                        ' Fields that the options treat as default fields are not turned into
                        ' parameters.
                        If pWshpParamOption.bIsDefaultField(pApFld.TagName, aExcludeList) Then
                            'ignore
                        Else
                            pWshParam = New WshParam
                            ' MEAN is kept only when the field has no additional params; otherwise
                            ' it is replaced by COMPMETHOD, or "" when that key is missing.
                            sCompMethod = "MEAN"
                            pCllAddParams = pApFld.GetAdditionalParams("", ";", "=", False)

                            If Not pCllAddParams Is Nothing Then
                                sCompMethod = pCllAddParams.GetValueString("COMPMETHOD", "")

                                sApLayerName = pCllAddParams.GetValueString("APLAYER", "")
                            End If
                            pWshParam.init(pApFld.Name, sCompMethod)


                            ' A standard parameter is added only when its raster layer resolved.
                            ' The APLAYER tag is tried first, then GetAssociatedApLayer, which
                            ' also matches by name; an unresolved layer skips the parameter
                            ' silently.
                            If Trim(UCase(sCompMethod)) <> "CUSTTYPE" Then
                                bHasStandardParams = True
                                If sApLayerName <> "" Then
                                    pSoureApLayer = pApLayers.GetApLayerByTagName(sApLayerName)
                                    If pSoureApLayer Is Nothing Then
                                        pSoureApLayer = GetAssociatedApLayer(pApFld, pApLayers)
                                    End If
                                    If Not pSoureApLayer Is Nothing Then
                                        pRasterLayer = pSoureApLayer.pLayer
                                        If Not pRasterLayer Is Nothing Then
                                            pWshParam.pRaster = pRasterLayer.Raster
                                            pWshParams.Add(pWshParam, pWshParam.sKeys)
                                        End If
                                    End If
                                Else
                                    ' Without APLAYER, the field's first configured layer is used
                                    ' as the source.
                                    If pApFld.ApLayers Is Nothing Then
                                        'nothing to compute from
                                    Else
                                        pSoureApLayer = Nothing
                                        For Each pFoundApLayer In pApFld.ApLayers.Values
                                            pSoureApLayer = pFoundApLayer
                                            Exit For
                                        Next
                                        If Not pSoureApLayer Is Nothing Then
                                            pRasterLayer = pSoureApLayer.pLayer
                                            If Not pRasterLayer Is Nothing Then
                                                pWshParam.pRaster = pRasterLayer.Raster
                                                pWshParams.Add(pWshParam, pWshParam.sKeys)
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' A custom parameter needs CUSTOPNAME; without it the field is set
                                ' to not Required, so the tool loop below skips it.
                                sMsg = pCllAddParams.GetValueString("CUSTOPNAME", "")
                                If Trim(sMsg) = "" Then
                                    pApFld.Required = False
                                    MsgBox("Custom operation CUSTOPNAME not defined in the XML for the parameter " & _
                                    pApFld.TagName & ". " & "This parameter will not be computed.", MsgBoxStyle.OkOnly, m_caption)

                                Else
                                    Try
                                        ' Creates the operator from its COM ProgID.
                                        pOp = CreateObject(sMsg)
                                    Catch ex As Exception
                                        pOp = Nothing
                                        ' On retry, the whole class name is upper-cased before the
                                        ' prefix is swapped. For example, "WshpTools9.MyOp"
                                        ' becomes "ESRI.PRIREFEN.WshpTools.MYOP".
                                        If UCase(sMsg).Contains("WSHPTOOLS9") Then
                                            Try
                                                sMsg = Replace(UCase(sMsg), "WSHPTOOLS9", "ESRI.PRIREFEN.WshpTools")
                                                pOp = ApConfigBasic.TryToCreateObject(sMsg)
                                            Catch ex1 As Exception
                                                pOp = Nothing
                                            End Try
                                        End If
                                    End Try

                                    ' If both creation attempts fail, the field is set to not
                                    ' Required and the user is told which operation is missing.
                                    If pOp Is Nothing Then
                                        pApFld.Required = False
                                        MsgBox("Custom operation " & sMsg & " used to compute parameter " & _
                                        pApFld.TagName & " not found. " & "This parameter will not be computed.", MsgBoxStyle.OkOnly, m_caption)
                                    Else
                                        ' The shared parameter collection passed to every tool
                                        ' call gets the map, DLL path, program manager, the full
                                        ' field list, and the delimiter.
                                        pWshParam.pOperator = pOp
                                        pParamaters.Add(m_pMap, "MAP")
                                        pParamaters.Add(m_pProgmgr.GetProgramParam(sConfigNodeName, ApConfigWork.K_DllPath, ""), "APPPATH")
                                        pParamaters.Add(m_pProgmgr, "PROGMGR")
                                        ' since there may be standard parameters too.
                                        pParamaters.SetValue(pReqApFields, "CAPFIELDS")
                                        pParamaters.Add(pWshpParamOption.sWshParamDelimiter, "PARAMDELIMITER")
                                        pWshParams.Add(pWshParam, pWshParam.sKeys)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                ' No computable parameters counts as completion, so 0 is returned rather than 1.
                If pWshParams.Count = 0 Then
                    MsgBox("The function cannot compute any of the selected parameters.", MsgBoxStyle.OkOnly, m_caption)
                    GetWSHParamsG = 0
                    Exit Function
                End If

                ' The target layer descriptor must hold a real feature layer before features are
                ' counted.
                If pApLayer.pLayer Is Nothing Then
                    GetWSHParamsG = 1
                    Exit Function
                End If
                pFeatLayer = pApLayer.pLayer
                pFeatClass = pFeatLayer.FeatureClass

                If pFeatClass Is Nothing Then
                    MsgBox(pFeatLayer.Name & " has not dataset.", MsgBoxStyle.OkOnly, m_caption)
                    GetWSHParamsG = 1
                    Exit Function
                End If
                ' An empty feature class ends the run with 1.
                If pFeatClass.FeatureCount(Nothing) = 0 Then
                    MsgBox(pFeatLayer.Name & " has 0 record.", MsgBoxStyle.OkOnly, m_caption)
                    GetWSHParamsG = 1
                    Exit Function
                End If
                pGeoDS = pFeatLayer
                pAordC = pFeatClass.FeatureCount(Nothing)
                pGeoDS = pFeatLayer
                pWksp = CType(pFeatClass, ESRI.ArcGIS.Geodatabase.IDataset).Workspace

                ' pAordC is reused: here it holds the selection count, and below it holds the
                ' start ticks.
                pSelSet = CType(pFeatLayer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectionSet
                pAordC = pSelSet.Count
                sRasterName = ApConfigBasic.GetTempFolder

                ' With no selection, the user must confirm processing every feature; Cancel leaves
                ' through Finally with the default return value 0.
                If pAordC = 0 Then
                    If MsgBox("No feature is selected in layer " & pFeatClass.AliasName & vbCrLf & "The selected parameter(s) will be calculated for each feature.", MsgBoxStyle.OkCancel, m_caption) = MsgBoxResult.Cancel Then
                        Exit Function
                    End If

                    output = False
                Else
                    output = True
                    ' Refreshes the selection set before the tools read it.
                    pSelSet.Refresh()
                End If
                bSuccessful = True
                pTrackcancel = New ESRI.ArcGIS.Display.CancelTrackerClass

                Dim sTime As Date = Date.Now
                ' The start ticks are kept for the total elapsed time shown in the final status
                ' message.
                pAordC = sTime.Ticks
                pTrackcancel = New ESRI.ArcGIS.Display.CancelTrackerClass
                Dim pProgressDlgFact As ESRI.ArcGIS.Framework.IProgressDialogFactory
                pProgressDlgFact = New ESRI.ArcGIS.Framework.ProgressDialogFactoryClass
                ' The progress dialog is tied to the cancel tracker.
                pProgressDialog2 = pProgressDlgFact.Create(pTrackcancel, 0)
                pProgressDialog2.ShowDialog()
                pProgressDialog2.Description = "Computing Subwatershed Parameters..."
                pProgressDialog2.Title = m_caption
                pProgressDialog2.Animation = ESRI.ArcGIS.Framework.esriProgressAnimationTypes.esriProgressSpiral
                pProgressDialog2.CancelEnabled = True

                ' Tells custom operations whether standard raster parameters are also present, and
                ' passes the configured temporary location.
                pParamaters.Add(bHasStandardParams, "HASSTANDARDPARAMS")
                sMsg = m_pProgmgr.GetProgramParam(sConfigNodeName, "TempLocation", "")
                pParamaters.Add(sMsg, "TempLocation")
                m_pProgmgr.SetMsg("Calling geoprocessing tool for each parameter...")
                ' Runs the geoprocessing tool for each required field against the target layer,
                ' with "GridID" passed to the tool. A result of 1 or an exception marks the run as
                ' failed, but the loop goes on to the next parameter.
                For Each pApFld In pReqApFields.Values
                    If pApFld.Required = True Then
                        m_pProgmgr.SetMsg("Calling geoprocessing tool for  " & pApFld.Name)
                        Try
                            sTime = Date.Now
                            Dim lStartTicks As Long = sTime.Ticks
                            flag2 = ""
                            If CShort(ApHydro.ArcHydroOp.ExecuteGPTool(pApFld, pFeatLayer, pParamaters, False, output, flag2, True, Nothing, "GridID")) = 1 Then
                                bSuccessful = False
                            End If

                            If flag1 = "" Then
                                ' The divisor 10000000 converts .NET ticks to seconds, since one
                                ' second is 10,000,000 ticks of 100 ns.
                                flag1 = pApFld.TagName & " : dt=" & ApConfigBasic.GetDSMsg(lStartTicks, -1, 10000000, "0", "s") & vbCrLf & flag2
                            Else
                                flag1 = flag1 & vbCrLf & pApFld.TagName & " : dt=" & ApConfigBasic.GetDSMsg(lStartTicks, -1, 10000000, "0", "s") & vbCrLf & flag2
                            End If
                        Catch ex As Exception
                            bSuccessful = False
                        End Try
                    End If
                Next
            End If

            ' Reads any "MSG" text stored in the shared parameters, and puts it into the summary.
            s = pParamaters.GetValueString("MSG", "")
            If bSuccessful = True Then
                ' Per-parameter timings appear only on success; on failure only the shared message
                ' follows the heading.
                s = m_caption & " successfully completed." & vbCrLf & s & vbCrLf + flag1
            Else
                s = m_caption & " completed with errors." & vbCrLf & s
            End If
            If Not m_pProgmgr Is Nothing Then
                m_pProgmgr.SetMsg(s & " dt=" & ApConfigBasic.GetDSMsg(pAordC, -1, 10000000, "0.00", "s"))
            End If
            If Not pProgressDialog2 Is Nothing Then
                pProgressDialog2.HideDialog()
            End If
            MsgBox(s, MsgBoxStyle.OkOnly, m_caption)
            ' Returns 0 after the summary whether or not any tool call failed.
            GetWSHParamsG = 0
            bSALoaded = True
            ' A normal finish keeps the edit session; an exception below asks CleanupEditSession
            ' to clear it.
            bClearEditSession = False

        Catch ex As System.Exception
            ' Unexpected errors are shown with the full exception text, and the function returns
            ' 1.
            MsgBox("GetWSHParamsG:" & ex.ToString(), MsgBoxStyle.OkOnly, m_caption)
            GetWSHParamsG = 1
            bSALoaded = False
            bClearEditSession = True
        Finally
            ' Runs on every exit path, including early Exit Function returns, hiding the progress
            ' dialog before the selection is restored.
            If Not pProgressDialog2 Is Nothing Then
                pProgressDialog2.HideDialog()
                pTrackcancel = Nothing
                pProgressDialog2 = Nothing
            End If
            pWshpEnv.CleanupEditSession(bClearEditSession)
            ' Puts the saved selection set back on the target layer and raises SelectionChanged,
            ' so the map and its selection listeners refresh after the tools ran.
            If Not pFeatLayer Is Nothing And Not pSelSet Is Nothing Then
                CType(pFeatLayer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectionSet = pSelSet
                CType(m_pMap, ESRI.ArcGIS.Carto.ISelectionEvents).SelectionChanged()
                m_pMxDoc.ActiveView.Refresh()
            End If
            If Not pRasterEnv Is Nothing Then
                pRasterEnv.Reset()
            End If
            pWshParams = Nothing
            pWshpParamOption = Nothing
            pApLayer = Nothing
            pApLayers = Nothing
            psReqFields = Nothing
            pAttField = Nothing
            psAllFields = Nothing
            If Not pFeatClass Is Nothing Then
                ' Releases the feature class COM reference explicitly instead of waiting for
                ' garbage collection.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatClass)

                pFeatClass = Nothing
            End If
            pFeatLayer = Nothing
            pSelSet = Nothing
            pParamaters = Nothing
            pRaster = Nothing
            pRasterLayer = Nothing
            pGeoDS = Nothing
            pAordC = Nothing

            ' Restores the cursor that was set at the start.
            If Not pCursor Is Nothing Then
                pCursor.SetCursor(1)
            End If
        End Try

    End Function
    ''' <summary>
    ''' Finds the layer named by a field's additional param (APLAYER by default) in cApLayers, first
    ''' by tag name and then by layer name. Returns Nothing when the field is Nothing, has no
    ''' additional params, matches nothing, or raises an exception.
    ''' </summary>
    Private Function GetAssociatedApLayer(ByRef pApFld As ApField, ByRef cApLayers As ApLayers, Optional ByRef ApLayerKeyName As String = "APLAYER") As ApLayer
        Dim pApLayer As ApLayer
        Dim pAddParam As String
        Dim pCollection As ApFramework.dCollection
        Try
            If pApFld Is Nothing Then
                Exit Function
            Else
                pCollection = pApFld.GetAdditionalParams("", ";", "=", False)
                If pCollection Is Nothing Then
                    Exit Function
                Else
                    ' An empty key falls back to APLAYER; because the argument is ByRef, the
                    ' caller's variable is changed too.
                    If ApLayerKeyName = "" Then
                        ApLayerKeyName = "APLAYER"
                    End If
                    pAddParam = pCollection.GetValueString(ApLayerKeyName, "")
                    pApLayer = cApLayers.GetApLayerByTagName(pAddParam)
                    ' Tag names are tried before display names, so a tag match wins when both
                    ' match.
                    If pApLayer Is Nothing Then
                        pApLayer = cApLayers.GetApLayerByName(pAddParam)
                    End If

                End If
            End If
        Catch ex As Exception
            pApLayer = Nothing
        End Try
        Return pApLayer
    End Function
End Class
