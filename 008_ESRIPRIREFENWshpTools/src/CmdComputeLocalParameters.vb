Imports System.Runtime.InteropServices
Imports System.Xml
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' The registry key written at registration is built from ClassId, so a changed GUID needs the
''' command registered again.
''' </summary>
<ComClass(CmdComputeLocalParameters.ClassId, CmdComputeLocalParameters.InterfaceId, CmdComputeLocalParameters.EventsId), _
 ProgId("ESRI.PRIREFEN.WSHPTools.CmdComputeLocalParameters")> _
Public Class CmdComputeLocalParameters
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

    ''' <summary>
    ''' Reset from the application document on each click, and read again in GetWSHParamsG
    ''' before each layer dialog.
    ''' </summary>
    Public m_pMxDoc As IMxDocument
    Public m_pMap As IMap
    Public m_pProgmgr As ApProgworkMgr

    Private m_sHelpTopic As String
    ''' <summary>
    ''' Scratch string shared by several reads in GetWSHParamsG; its value only matters right
    ''' after each assignment.
    ''' </summary>
    Private s As String
    ''' <summary>
    ''' Holds the same function name as the "WshParams" literals below; only the help-topic
    ''' lookups read it.
    ''' </summary>
    Public K_FUNCTIONNAME As String = "WshParams"

#Region "COM GUIDs"
    Public Const ClassId As String = "b4c1ace9-a92a-4688-a5c5-b357ae2d642e"
    Public Const InterfaceId As String = "669f3ebf-9a4e-4113-9d2e-ddf0e7bb98d0"
    Public Const EventsId As String = "03abbd49-55e3-4369-9d35-f940341f25f2"
#End Region

    ' ArcMap application object used to access underlying application functionality,
    ' ArcMap events and properties.
    Private m_application As IApplication

#Region "COM Registration Function(s)"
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

#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Required method for ArcGIS Component Category registration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The braces are doubled to escape them in String.Format, so the GUID ends up wrapped
        ' once, as HKEY_CLASSES_ROOT\CLSID\{b4c1ace9-...}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)

    End Sub
    ''' <summary>
    ''' Required method for ArcGIS Component Category unregistration -
    ''' Do not modify the contents of this method with the code editor.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)

    End Sub

#End Region
#End Region

    Public Sub New()
        Try

            MyBase.m_category = "ESRI.PRIREFEN.WSHPTools"  'localizable text 
            MyBase.m_caption = "Compute Local Parameters"    'localizable text 
            MyBase.m_message = "Compute Local Parameters"    'localizable text 
            MyBase.m_toolTip = "Compute Local Parameters"  'localizable text 
            ' Taken from the runtime type name, so renaming the class changes the command's
            ' internal name.
            MyBase.m_name = MyBase.GetType.Name   'unique id, non-localizable (e.g. "MyCategory_ArcMapCommand")

        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The command is enabled only when hosted in ArcMap, and only then is the tool
    ''' configuration loaded.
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

            If m_enabled Then
                ' Loads the configuration once per session; later calls see it already loaded
                ' and skip init.
                If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                    ApConfig.init(m_application, "ArcHydroTools.xml", True)
                End If
            End If
        End If
    End Sub

    Public Overrides Sub OnClick()
        Try
            ' Checked again here so a click still has the configuration even when OnCreate did
            ' not load it.
            If Not ApConfig.XMLLoaded("ArcHydroTools.xml") Then
                ApConfig.init(m_application, "ArcHydroTools.xml", True)
            End If
            ' Bit test on the debug level: a level of 2, 3 or 6 logs this line, a level of 4
            ' does not.
            If (ApConfigBasic.ProgDebugLevel And 2) = 2 Then ApConfig.Write2Log(Me.GetType.ToString & " first time chking XMLFILE is loaded=" & ApConfig.XMLLoaded("ArcHydroTools.xml"))
            m_pMxDoc = CType(m_application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
            m_pMap = m_pMxDoc.FocusMap

            Dim pUID As ESRI.ArcGIS.esriSystem.UID
            pUID = New ESRI.ArcGIS.esriSystem.UID
            pUID.Value = "ESRI.PRIREFEN.ApFramework.ApProgWorkMgr"
            ' Nothing when the progress manager extension is not loaded; GetWSHParamsG then
            ' does no computation.
            m_pProgmgr = CType(m_application.FindExtensionByCLSID(pUID), ApProgworkMgr)


            GetWSHParamsG(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"))
        Catch ex As Exception
            MsgBox("OnClick:" & ex.ToString, vbOKOnly, m_caption)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when it finishes, and also when no selected parameter can be computed; returns
    ''' 1 on cancel, missing configuration or input, or an exception.
    ''' </summary>
    Public Function GetWSHParamsG(ByVal sConfigNodeName As String) As Short
        Dim pMouseCursor As IMouseCursor
        Dim pGpUtilitiesEx As IGPUtilities2
        Dim ep As ExtractParams
        Dim cParas As dCollection
        Dim cDataAssign As New dCollection
        Dim cParamFields As ApFields
        Dim cRelatedFields As ApFields
        Dim cLayers As ApLayers
        Dim param_lyr As ApLayer
        Dim pLayer As ApLayer
        Dim pApLayer As ApLayer
        Dim pApFld As ApField
        Dim sApLayerKeyName As String
        Dim pFLayer As IFeatureLayer = Nothing
        Dim pDataset As IFeatureClass
        Dim pFDataset As IDataset
        Dim pFeatureCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim cSelectionSet As ISelectionSet = Nothing
        Dim pRasterLayer As IRasterLayer
        Dim pGeoDataset As IGeoDataset
        Dim oRaster As IRaster
        Dim cParams As dCollection
        Dim timStart As Long
        Dim sErrMsg As String
        Dim bSuccess As Boolean
        Dim bAbort As Boolean

        Try

            pGpUtilitiesEx = New GPUtilities
            pMouseCursor = New MouseCursor
            ' The cursor is set back with SetCursor(1) in the Finally block on every exit
            ' path.
            pMouseCursor.SetCursor(2)

            If Not m_pProgmgr Is Nothing Then

                'chk if SpatialAnalyst extension is loaded, no need to unload it
                Dim bloaded As Boolean
                Dim bUnLoadedByUs As Boolean 'nouse here, to keep here for signitures
                ' The extension must be loaded before any dialog is shown; bUnLoadedByUs only
                ' picks the longer message.
                If Not m_pProgmgr.pUtils.IsExtensionLoadedByName(m_application, "Spatial Analyst", bUnLoadedByUs, bloaded) Then
                    Dim sMsg As String
                    If bUnLoadedByUs Then
                        sMsg = "Spatial Analyst is required for this operation." & vbCrLf _
                        & "Please check on the Spatial Analyst Extention." & vbCrLf _
                        & "Goto: Tools->Extensions->Spatial Analyst"
                    Else
                        sMsg = "Spatial Analyst is required for this operation."
                    End If

                    MsgBox(sMsg)
                    GetWSHParamsG = 1
                    Exit Function
                End If


                ep = New ExtractParams
                ' Any value other than "0" after trimming, including an empty one, turns on
                ' ignoring NoData.
                s = m_pProgmgr.GetFunctionParam(sConfigNodeName, "WshParams", ep.GetConst(ExtractParams.E_Const.IGNORENODATA))
                'OID=FEATUREID;DAREASHP=D_AREA;IAREASHP=I_AREA;ATTRPRJFILE=ATTRPRJFILE;NODATA=0:-1:1 
                ep.bIgnoreNoData = IIf(Trim(s) = "0", False, True)

                ' The delimiter is kept untrimmed and is later passed to custom operators
                ' under PARAMDELIMITER.
                s = m_pProgmgr.GetFunctionParam(sConfigNodeName, "WshParams", ep.GetConst(ExtractParams.E_Const.PARAMDELIMITER))
                ep.sWshParamDelimiter = s

                'get params to be computed
                Dim eParamNode As XmlNode
                Dim cAdditionalParamFields As ApFields
                'get fieldcollection cllection
                eParamNode = m_pProgmgr.GetFunctionParamNode(sConfigNodeName, "WshParams", "ApFields[@TagName='ApFields']")
                If Not eParamNode Is Nothing Then  'taking the ApFields from  
                    cParamFields = m_pProgmgr.GetApFields(eParamNode)
                Else
                    MsgBox("Parameters not defined in the XML.", vbOKOnly, m_caption)
                    GetWSHParamsG = 1
                    Exit Function
                End If


                Dim pfrmDlgBox As frmSelection
                If pfrmDlgBox Is Nothing Then pfrmDlgBox = New frmSelection

                ' On OK the dialog's field list replaces cParamFields, so everything after
                ' this sees only the user's selection.
                pfrmDlgBox.init(cParamFields, 0, False) 'ccapfields -> selected fields, cApFields -> available fields in list for selection
                pfrmDlgBox.ShowDialog()
                If pfrmDlgBox.bCancelled Then
                    GetWSHParamsG = 1
                    pfrmDlgBox.Close()
                    Exit Function
                End If
                cParamFields = pfrmDlgBox.cApFields
                pfrmDlgBox.Close()

                m_pProgmgr.SetMsg(cParamFields.Count & " parameters selected.")
                ' Lets the status message paint before the next dialog takes over.
                System.Windows.Forms.Application.DoEvents()


                ' now Get the ParamLayer created with the additional fields necessary for output
                eParamNode = m_pProgmgr.GetFunctionParamNode(sConfigNodeName, "WshParams", "ApFields[@TagName='AdditionalFields']")
                If Not eParamNode Is Nothing Then  'processing the additional fields  
                    cAdditionalParamFields = m_pProgmgr.GetApFields(eParamNode)
                End If
                cLayers = New ApLayers
                ' The parameter layer is created with the selected parameter fields, and the
                ' additional output fields are appended only if it was created.
                param_lyr = cLayers.Create(ep.GetConst(ExtractParams.E_Const.PARAMLYR), True, ApLayer.ApLayerType.FeatureLayer, ApLayer.ApLayerCreation.E_CanCreateOrAppend, cParamFields) 'must exist
                If Not param_lyr Is Nothing AndAlso Not cAdditionalParamFields Is Nothing AndAlso cAdditionalParamFields.Count > 0 Then
                    For Each pAddFld As ApField In cAdditionalParamFields.Values
                        ' Output fields are forced Required with nulls allowed, so they are
                        ' created even when a feature gets no value.
                        pAddFld.Required = True
                        pAddFld.AllowNull = esriFieldUsage.esriNullAlwaysAllowed
                        param_lyr.Fields.Add(pAddFld, pAddFld.TagName)
                    Next
                End If

                'we should not ask for inputs that are derived from other inputs:
                'for each required parameter pick up the fields of its DerivedParams layer
                'and add them to the parameter layer
                Dim DerivedParamsFields As New ApFields
                ' Fields produced by a selected parameter's DerivedParams layer are attached
                ' to the parameter layer as outputs, so the user is not asked for an input
                ' layer for them.
                For Each pApFld In cParamFields.Values
                    Dim DerivedFields As ApFields = Nothing
                    'get the corresponding ApLayer field if any, corresponding to this field
                    If pApFld.Required AndAlso Not pApFld.ApLayers Is Nothing AndAlso Not pApFld.ApLayers.GetApLayerByTagName("DerivedParams") Is Nothing Then
                        DerivedFields = pApFld.ApLayers.GetApLayerByTagName("DerivedParams").Fields
                        If Not DerivedFields Is Nothing AndAlso DerivedFields.Count > 0 Then
                            ' A parameter that has derived fields is marked redo_mustcreate.
                            pApFld.MustExist = ApField.ApFieldMustExist.E_CheckOrCreate
                            For Each pDervFld As ApField In DerivedFields.Values
                                'check if it is in the parametrs , then it will remain else it needs to be prompted for input
                                pDervFld.Required = True
                                pDervFld.AllowNull = esriFieldUsage.esriNullAlwaysAllowed
                                DerivedParamsFields.Add(pDervFld, pDervFld.TagName)
                            Next
                        End If
                    End If

                Next

                'now we need to chk if we need to pick inputs for these dirved params
                If DerivedParamsFields.Count > 0 Then
                    For Each pField As ApField In DerivedParamsFields.Values
                        param_lyr.Fields.Add(pField, pField.TagName)
                    Next
                End If

                cLayers.Add(param_lyr, param_lyr.TagName)


                'a)User to select layers: Except for StreamsLayer,WStreamJn,WStreamFc,WShedJN,WStreamsServiceArea,  with above layers then as the selection list
                'b)While Determining the layers to be considered as the selection list, both from XML and /or for an existing ApField, 
                '       if an ApLayer with key ApLayerKey is found use it,
                '       else match TagName of ApField with the available layers and exclude those matched.  
                '       For layers not matched exclude them from the selection
                Dim sElementName As String
                cParas = New dCollection
                m_pMxDoc = CType(m_application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                sElementName = m_pProgmgr.GetElementName(m_pMxDoc.FocusMap())

                cParas.Add(m_caption, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_Title))
                m_sHelpTopic = m_pProgmgr.GetFunctionParam(sConfigNodeName, K_FUNCTIONNAME, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))
                m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
                m_sHelpTopic = ApConfigBasic.ConstructHelpTopic(m_sHelpTopic)

                If m_sHelpTopic.EndsWith(".htm") = False Then
                    m_sHelpTopic = m_sHelpTopic & ".htm"
                End If

                cParas.Add(ApConfigWSHP.helpFileName, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName))
                cParas.Add(m_sHelpTopic, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))


                cParas.Add(0, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_Verify))
                cParas.Add(sElementName, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_Name))
                cParas.Add(sConfigNodeName, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_ConfigNodeName))
                ' Selection mode 0: this first dialog binds the parameter layer; the first
                ' returned collection replaces cLayers.
                cLayers = m_pProgmgr.GetApLayersByCollection(cLayers, cParas).GetValue(0)
                If cLayers Is Nothing Then
                    GetWSHParamsG = 1
                    Return GetWSHParamsG
                End If
                ' Looked up again because the dialog returns its own layer collection.
                param_lyr = cLayers.GetApLayerByTagName(ep.GetConst(ExtractParams.E_Const.PARAMLYR))
                If param_lyr Is Nothing Then
                    GetWSHParamsG = 1
                    Return GetWSHParamsG
                End If


                If Not pMouseCursor Is Nothing Then pMouseCursor.SetCursor(2)
                cRelatedFields = New ApFields
                m_pProgmgr.SetMsg("Getting related parameters....")
                ' Related fields are pulled in only when they are among the user's selected
                ' fields, and only one level deep: the related fields of a related field are
                ' added, nothing further.
                For Each pApFld In cParamFields.Values
                    'if a parameter is required then get the list of related fields of this parameter
                    '   i.  GetApLayerByTagName("RelatedParams" with its fields list
                    '   ii. check if a field with same TagName, exists in cParamFields 
                    If pApFld.Required AndAlso Not pApFld.ApLayers Is Nothing AndAlso Not pApFld.ApLayers.GetApLayerByTagName("RelatedParams") Is Nothing Then
                        pLayer = pApFld.ApLayers.GetApLayerByTagName("RelatedParams")
                        If Not pLayer Is Nothing Then
                            Dim pApFieldR, pApFieldL As ApField
                            For Each pApFieldL In pLayer.Fields.Values
                                pApFieldR = cParamFields.GetApFieldByTagName(pApFieldL.TagName)
                                If Not pApFieldR Is Nothing Then
                                    If Not pApFieldR.ApLayers Is Nothing Then
                                        Dim pApLayerL As ApLayer
                                        Dim pApFieldSLL, pApFieldSLR As ApField
                                        pApLayerL = pApFieldR.ApLayers.GetApLayerByTagName("RelatedParams") 'somehow we should make this generic
                                        If Not pApLayerL Is Nothing Then

                                            For Each pApFieldSLL In pApLayerL.Fields.Values
                                                'the sub Layers/Fields in the related parameters are very likly to be a part of Self Layer
                                                'they are allways required
                                                pApFieldSLR = cParamFields.GetApFieldByTagName(pApFieldSLL.TagName)
                                                If Not pApFieldSLR Is Nothing Then
                                                    pApFieldSLR.Required = True
                                                    cRelatedFields.Add(pApFieldSLR, pApFieldSLR.TagName)
                                                End If
                                            Next
                                        End If
                                    End If
                                    ' A related parameter is forced Required even if the
                                    ' user's selection left it optional.
                                    pApFieldR.Required = True

                                    cRelatedFields.Add(pApFieldR, pApFieldR.TagName)
                                End If
                            Next

                        End If
                    End If

                Next
                'selected fields that are not derived from other params are added to the related fields
                For Each pApFld In cParamFields.Values
                    If DerivedParamsFields.GetApFieldByTagName(pApFld.TagName) Is Nothing Then
                        cRelatedFields.Add(pApFld, pApFld.TagName)
                    End If
                Next


                'now all the required params layers/fields that needs to be selected from the user
                'should be presented as the ApLayers with the Added Parameters of the Param being the attributes 
                'of the layer. For the Params with no attributes there will onle one ApLayer in the ApFileds.APLayers collection
                'If more then 1 ApLayers then the user makes a loop back up in which ApLayer User can choose the layer for the param
                cLayers = New ApLayers
                ' Builds the list of input layers for the second dialog: one layer per APLAYER
                ' key; the field's own layer when it has exactly one; otherwise a generic
                ' raster layer named after the field.
                For Each pApFld In cRelatedFields.Values
                    If pApFld.Required Then
                        Dim ds As dCollection 'information about the Required/Related Parameters

                        ds = pApFld.GetAdditionalParams
                        If Not ds Is Nothing Then
                            s = ds.GetValueString("COMPMETHOD", "")
                            If Trim(UCase(s)) <> "CUSTTYPE" Then
                                sApLayerKeyName = ds.GetValueString("APLAYER", "")
                                'first check if there is an ApLyr corresponding to the additional param info ApLayer
                                If sApLayerKeyName <> "" Then
                                    pLayer = cLayers.Create(sApLayerKeyName, True, ApLayer.ApLayerType.RasterLayer)
                                    cLayers.Add(pLayer, pLayer.TagName)
                                Else
                                    'If there is only 1 apLayer then creat ApLayer for that
                                    'if pApFld.ApLayers.count >1 then ask user to select the corresponding ApLayer for that param
                                    If Not pApFld.ApLayers Is Nothing Then  'a) there can be more than one layers from which this param can be computedd
                                        If pApFld.ApLayers.Count = 1 Then
                                            Dim cALayers As ApLayers = pApFld.ApLayers
                                            If Not cALayers Is Nothing Then
                                                Dim pFldApLayer As ApLayer
                                                For Each pFldApLayer In cALayers.Values
                                                    pFldApLayer.ForInput = True
                                                    cLayers.Add(pFldApLayer, pFldApLayer.TagName)
                                                Next
                                            End If
                                        Else
                                            ' With several candidate layers the user chooses one
                                            ' raster, which is recorded under the field's
                                            ' TagName as APLAYER.
                                            pLayer = cLayers.Create(pApFld.TagName, True, ApLayer.ApLayerType.RasterLayer, ApLayer.ApLayerCreation.E_CanCreateAndClear, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, True)
                                            ds.SetValue(pApFld.TagName, "APLAYER")
                                            ds.SetValue("", "DATASET")
                                            ds.SetValue("1", "LAYERTYPE")
                                            cLayers.Add(pLayer, pLayer.TagName)
                                        End If
                                    End If
                                End If 'active code
                            Else 'CUSTOMTYPE
                                'We here want to use only raster layers of the required params
                                'also there can be more than 1 raster type available in the XML as of now
                                'Go by the XML only
                                'Required params layers in Xml if defined as Input False will be part of this list
                                Dim cALayers As ApLayers = pApFld.ApLayers
                                If Not cALayers Is Nothing Then
                                    Dim pFldApLayer As ApLayer
                                    For Each pFldApLayer In cALayers.Values
                                        ' Case-insensitive, trimmed comparison; the
                                        ' RelatedParams and DerivedParams containers are never
                                        ' offered as input layers.
                                        If Trim(UCase(pFldApLayer.TagName)) <> Trim(UCase("RelatedParams")) And Trim(UCase(pFldApLayer.TagName)) <> Trim(UCase("DerivedParams")) Then
                                            'dont want the layer to be visible if Forglobal is set to 1 and the layer is inputlayer
                                            Dim bVisible As Boolean = False
                                            Dim bnode As XmlNode
                                            bnode = pFldApLayer.XMLNode
                                            Dim oNVMap As XmlNamedNodeMap
                                            oNVMap = bnode.Attributes
                                            If Not oNVMap Is Nothing Then
                                                Dim sXMLNodeName As String
                                                Dim elemV As XmlAttribute
                                                For Each elemV In oNVMap
                                                    sXMLNodeName = Trim(UCase(elemV.Name))
                                                    ' IsNumeric guards the numeric comparison; with
                                                    ' AndAlso, non-numeric text never reaches it. "1" or
                                                    ' "1.0" leaves the layer out of the dialog, "2"
                                                    ' keeps it.
                                                    If sXMLNodeName = Trim(UCase("ForGlobal")) AndAlso IsNumeric(elemV.InnerText) AndAlso elemV.InnerText = 1 Then
                                                        bVisible = True
                                                    End If
                                                Next
                                            End If

                                            'this is to make sure only the inputlayers are visible to user
                                            If Not pFldApLayer.ForInput Then pFldApLayer.CanCreate = ApLayer.ApLayerCreation.E_CanCreateOrAppend
                                            If Not bVisible Then
                                                cLayers.Add(pFldApLayer, pFldApLayer.TagName)
                                            End If
                                        End If
                                    Next
                                End If
                            End If 'CUSTOMTYPE
                        ElseIf Not pApFld.ApLayers Is Nothing Then
                            'no additional params,all derived params will be of this type
                            If pApFld.ApLayers.Count = 1 Then
                                Dim cALayers As ApLayers = pApFld.ApLayers
                                If Not cALayers Is Nothing Then
                                    Dim pFldApLayer As ApLayer
                                    For Each pFldApLayer In cALayers.Values
                                        pFldApLayer.ForInput = True
                                        cLayers.Add(pFldApLayer, pFldApLayer.TagName)
                                    Next
                                End If
                            Else
                                pLayer = cLayers.Create(pApFld.TagName, True, ApLayer.ApLayerType.RasterLayer, ApLayer.ApLayerCreation.E_CanCreateAndClear, Nothing, esriGeometryType.esriGeometryAny, esriFeatureType.esriFTSimple, True)
                                ' Appends APLAYER, RASTER and LAYERTYPE entries keyed by the
                                ' field's TagName to the field's additional-parameter string.
                                pApFld.AdditionalParams = pApFld.AdditionalParams & ";" & "APLAYER" & "=" & pApFld.TagName & ";" & "RASTER" & "=" & pApFld.TagName & ";" & "LAYERTYPE" & "=" & "1"
                                cLayers.Add(pLayer, pLayer.TagName)
                            End If
                        End If 'ad param nothing
                    End If
                Next
                s = ""
                GetWSHParamsG = 0

                If cLayers.Count > 0 Then
                    cParas = New dCollection
                    m_pMxDoc = CType(m_application.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument)
                    sElementName = m_pProgmgr.GetElementName(m_pMxDoc.FocusMap())

                    cParas.Add(m_caption, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_Title))
                    m_sHelpTopic = m_pProgmgr.GetFunctionParam(sConfigNodeName, K_FUNCTIONNAME, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))
                    m_sHelpTopic = IIf(m_sHelpTopic = "", m_caption, m_sHelpTopic)
                    m_sHelpTopic = ApConfigBasic.ConstructHelpTopic(m_sHelpTopic)

                    If m_sHelpTopic.EndsWith(".htm") = False Then
                        m_sHelpTopic = m_sHelpTopic & ".htm"
                    End If

                    cParas.Add(ApConfigWSHP.helpFileName, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpFileName))
                    cParas.Add(m_sHelpTopic, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_HelpTopic))

                    'If User does not select any layer as selected layer, then the function will take 
                    'all the features as the target feature, user will be asked for confirmation in this case
                    cParas.Add(1, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_Verify))
                    cParas.Add(sElementName, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_Name))
                    cParas.Add(sConfigNodeName, m_pProgmgr.GetResString(ApConfigWork.ApKeyConstants.E_ConfigNodeName))
                    cLayers = m_pProgmgr.GetApLayersByCollection(cLayers, cParas).GetValue(0)
                    cParas = Nothing
                    If cLayers Is Nothing Then
                        GetWSHParamsG = 1
                        Return GetWSHParamsG
                    End If


                    'we need to find the smallest grid that is required for this operation
                    Dim minCellSize As Double = 0
                    'ideally this should be the first from the NATLCLASS param
                    For Each pLayer In cLayers.Values
                        If pLayer.LayerType = ApLayer.ApLayerType.RasterLayer Then

                            'This is a hack for getting user selected grid
                            pRasterLayer = pLayer.pLayer


                            If Not pRasterLayer Is Nothing Then
                                pGeoDataset = pRasterLayer.Raster
                                Dim pRasterProp As IRasterProps = pGeoDataset
                                If minCellSize = 0 Then
                                    minCellSize = pRasterProp.MeanCellSize().X
                                    oRaster = pGeoDataset
                                Else
                                    If minCellSize > pRasterProp.MeanCellSize.X Then
                                        minCellSize = pRasterProp.MeanCellSize().X
                                        oRaster = pGeoDataset
                                    End If
                                End If
                            End If
                        End If
                    Next

                End If 'cLayyers > 0

                If param_lyr Is Nothing Then
                    GetWSHParamsG = 1
                    Return GetWSHParamsG
                End If

                'check if a ApLayer is associated with the layer selected by User, if found link it with the corresponding field of cField
                'If the user selected layer is not a ApLayer thats because this layer doesn't path ApLayer to Field relationhip
                'in XML as defined for AH layers/Fields. In this case look at the keyname for the Derived Layer.
                'Note that we expect the user selected layer is that Derived Layer. 
                For Each oKey As Object In cDataAssign.ReturnKeys
                    If TypeOf cDataAssign.GetValue(oKey) Is ApLayer Then
                        pLayer = cDataAssign.GetValue(oKey)
                        If pLayer.pLayer Is Nothing Then
                            pApLayer = cLayers.GetApLayerByTagName(pLayer.TagName)
                            cDataAssign.SetValue(pApLayer, oKey)
                        End If
                    End If
                Next
                'Set pLayer and pField for all related params layer and fields
                'can happen that both cApLayers.and pRequiredApLayers has the same key
                For Each pApFld In cRelatedFields.Values
                    If pApFld.Required Then
                        If Not pApFld.ApLayers Is Nothing Then
                            If pApFld.ApLayers.Count > 0 Then
                                Dim cALayers As ApLayers = pApFld.ApLayers
                                Dim pFldApLayer As ApLayer
                                Dim pUserSelectedApLayer As ApLayer

                                For Each pFldApLayer In cALayers.Values
                                    pUserSelectedApLayer = cLayers.GetApLayerByTagName(pFldApLayer.TagName)
                                    If Not pUserSelectedApLayer Is Nothing Then
                                        If Not pUserSelectedApLayer.pLayer Is Nothing Then
                                            pFldApLayer.pLayer = pUserSelectedApLayer.pLayer
                                        Else
                                            pFldApLayer.pTable = pUserSelectedApLayer.pTable
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next


                'Assign Params
                Dim bHasStandardParams As Boolean = False
                Dim pParamOp As IWSHParamOp
                Dim pWshParam As WshParam
                cParams = New dCollection
                For Each pApFld In cRelatedFields.Values
                    If pApFld.Required Then
                        'check if we have a standard param for this
                        m_pProgmgr.SetMsg("Processing parameter " & pApFld.Name)
                        ' Default fields get no WshParam and are not computed here.
                        If Not ep.bIsDefaultField(pApFld.TagName) Then
                            pWshParam = New WshParam
                            ' "MEAN" applies only when the field has no additional params;
                            ' otherwise COMPMETHOD is read, and a missing COMPMETHOD gives "".
                            s = "MEAN" '"COMPMETHOD" - Compilation Method
                            Dim dp As dCollection
                            sApLayerKeyName = ""
                            dp = pApFld.GetAdditionalParams
                            If Not dp Is Nothing Then
                                s = dp.GetValueString("COMPMETHOD", "")
                                sApLayerKeyName = dp.GetValueString("APLAYER", "")
                            End If
                            pWshParam.init(pApFld.Name, s)

                            ' A standard parameter goes into cParams only when a raster layer
                            ' is resolved for it; otherwise it is left out without a message.
                            If Trim(UCase(s)) <> "CUSTTYPE" Then
                                bHasStandardParams = True
                                'Assign a Raster for this field: default is based on the layer/field specific method
                                'if pApFld not coming from XML: use the one derived from other fields of the same layer
                                If sApLayerKeyName <> "" Then
                                    pLayer = cLayers.GetApLayerByTagName(sApLayerKeyName)
                                    If pLayer Is Nothing Then
                                        ' Falls back to matching the APLAYER value by TagName,
                                        ' then by layer name.
                                        pLayer = GetAssociatedApLayer(pApFld, cLayers, "APLAYER")
                                    End If
                                    If Not pLayer Is Nothing Then
                                        Dim pRLayer As IRasterLayer = pLayer.pLayer
                                        If Not pRLayer Is Nothing Then
                                            pWshParam.pRaster = pRLayer.Raster
                                            cParams.Add(pWshParam, pWshParam.sKeys)
                                        End If
                                    End If
                                ElseIf Not pApFld.ApLayers Is Nothing Then
                                    'pRaster can be null though for a standard parameter
                                    'we assign raster even in this case from the required raster layers in cLayers(user selected layers)
                                    'the raster ,mean grid is applicable only in the case the field has one grid that can be used for calculating the stat.
                                    For Each pApLayer In pApFld.ApLayers.Values
                                        ' Takes only the first ApLayer of the field, which the
                                        ' loop above bound to the user's selection.
                                        pLayer = pApLayer
                                        Exit For
                                    Next
                                    If Not pLayer Is Nothing Then
                                        Dim pRLayer As IRasterLayer = pLayer.pLayer
                                        If Not pRLayer Is Nothing Then
                                            pWshParam.pRaster = pRLayer.Raster
                                            cParams.Add(pWshParam, pWshParam.sKeys)
                                        End If
                                    End If
                                End If
                            Else
                                'If no standard param then assign a custom function
                                Dim sCustomF As String
                                ' dp is not Nothing here: CUSTTYPE can only come from a value
                                ' read from dp.
                                sCustomF = dp.GetValueString("CUSTOPNAME", "")
                                If Trim(sCustomF) = "" Then
                                    ' Clearing Required keeps this field out of field creation
                                    ' before editing.
                                    pApFld.Required = False
                                    MsgBox("Custom operation CUSTOPNAME not defined in the XML for the parameter " & pApFld.TagName & ". This parameter will not be computed.", vbOKOnly, m_caption)
                                Else
                                    'try to create object and assign the pParmaop
                                    Try
                                        pParamOp = CreateObject(sCustomF)
                                    Catch ex As Exception
                                        pParamOp = Nothing
                                        'Use previous name of WSHPTools for backward compatibility when XML file was not updated for V10.
                                        If UCase(sCustomF).Contains("WSHPTOOLS9") Then
                                            Try
                                                sCustomF = Replace(UCase(sCustomF), "WSHPTOOLS9", "ESRI.PRIREFEN.WshpTools")
                                                pParamOp = ApConfigBasic.TryToCreateObject(sCustomF)
                                            Catch ex2 As Exception
                                                pParamOp = Nothing
                                            End Try
                                        End If
                                    End Try
                                    If pParamOp Is Nothing Then
                                        pApFld.Required = False
                                        MsgBox("Custom operation " & sCustomF & " used to compute parameter " & pApFld.TagName & " not found. This parameter will not be computed.", vbOKOnly, m_caption)
                                    Else
                                        pWshParam.pOperator = pParamOp
                                        ' Shared context that ExtParametersByFeatureG receives
                                        ' through cDataAssign for every feature.
                                        cDataAssign.Add(m_pMap, "MAP")
                                        cDataAssign.Add(m_pProgmgr.GetProgramParam(sConfigNodeName, ApConfigWork.K_DllPath), "APPPATH")
                                        cDataAssign.Add(m_pProgmgr, "PROGMGR")
                                        cDataAssign.SetValue(cRelatedFields, "CAPFIELDS")
                                        cDataAssign.Add(ep.sWshParamDelimiter, "PARAMDELIMITER")

                                        cParams.Add(pWshParam, pWshParam.sKeys)
                                    End If
                                End If
                            End If 'no stndrd params: custom function
                        End If 'bisdeaultfield
                    End If
                Next

                ' Stops before any field is created or any feature is touched.
                If cParams.Count = 0 Then
                    MsgBox("The function cannot compute any of the selected parameters.", vbOKOnly, m_caption)
                    GetWSHParamsG = 0
                    Return GetWSHParamsG
                End If

                ' Nothing when no layer was bound to the parameter layer in the first dialog.
                If param_lyr.pLayer Is Nothing Then
                    GetWSHParamsG = 1
                    Return GetWSHParamsG
                End If

                'saving to the selected layer
                pFLayer = param_lyr.pLayer
                pDataset = pFLayer.FeatureClass
                Dim nCount As Integer
                If pDataset Is Nothing Then
                    MsgBox(pFLayer.Name & " has not dataset.", vbOKOnly, m_caption)
                    GetWSHParamsG = 1
                    Return GetWSHParamsG
                End If
                ' An empty feature class stops here, before fields are added or an edit
                ' session starts.
                nCount = pDataset.FeatureCount(Nothing)
                If nCount = 0 Then
                    MsgBox(pFLayer.Name & " has 0 record.", vbOKOnly, m_caption)
                    GetWSHParamsG = 1
                    Return GetWSHParamsG
                End If
                pFDataset = pDataset
                Dim cFields As New ApFields

                'make sure that all selected params are included in the fields list before editing starts
                For Each pReqFld As ApField In cRelatedFields.Values
                    If pReqFld.Required AndAlso pDataset.Fields.FindField(pReqFld.Name) < 0 Then
                        cFields.Add(pReqFld, pReqFld.Name)
                    End If
                Next

                'adding additional fields as the required fields
                If cFields.Count > 0 Then
                    m_pProgmgr.pUtils.AllFieldsOk(m_application, param_lyr, cFields, pFDataset.Workspace, "")
                End If

                ' Kept so the Finally block can restore this selection after editing.
                cSelectionSet = CType(pFLayer, IFeatureSelection).SelectionSet
                nCount = cSelectionSet.Count

                Dim tempDir As String = ApConfigBasic.GetTempFolder()
                Dim nResponse As Integer

                If nCount = 0 Then
                    nResponse = MsgBox("No feature is selected in layer " & pDataset.AliasName & vbCrLf & "The selected parameter(s) will be calculated for each feature.", vbOKCancel, m_caption)
                    If nResponse = vbCancel Then
                        GetWSHParamsG = 1
                        Return GetWSHParamsG
                    End If
                    ' Non-recycling cursor: each NextFeature returns a separate feature
                    ' object, which is stored in cDataAssign and edited.
                    pFeatureCursor = pDataset.Search(Nothing, False)
                    nCount = pDataset.FeatureCount(Nothing)
                Else
                    ' Refreshed so the search reflects the current selection.
                    cSelectionSet.Refresh()
                    cSelectionSet.Search(Nothing, False, pFeatureCursor)
                End If

                ' The edit session opens after the cursor exists; every exit from here on ends
                ' it in the Finally block.
                pGpUtilitiesEx.SetupEditSession(pDataset)
                pFeature = pFeatureCursor.NextFeature
                bSuccess = True
                Dim pTrackCancel As ITrackCancel = New CancelTracker

                timStart = Date.Now.Ticks
                Dim n As Integer = 0
                Dim bResult As Boolean
                'bnumber of layers to be used,
                cDataAssign.Add(bHasStandardParams, "HASSTANDARDPARAMS")
                Dim sTempLocation As String
                sTempLocation = m_pProgmgr.GetProgramParam(sConfigNodeName, "TempLocation")
                cDataAssign.Add(sTempLocation, "TempLocation")
                Do While Not (pFeature Is Nothing)
                    If Not pMouseCursor Is Nothing Then pMouseCursor.SetCursor(2)

                    ' Leaving here still runs the Finally block with bAbort False, so features
                    ' already processed keep their values.
                    If Not pTrackCancel.Continue Then
                        MsgBox("Operation cancelled by the user!")
                        GetWSHParamsG = 1
                        Exit Function
                    End If
                    n = n + 1

                    ' Both keys point at the current feature, replacing the previous one.
                    cDataAssign.SetValue(pFeature, "MFEATURE") 'setting the feature to default watershed
                    cDataAssign.SetValue(pFeature, "LOCALFEATURE") 'setting the feature to default watershed

                    m_pProgmgr.SetMsg("Processing (" & n & " of " & nCount & ") feature(s) " & pDataset.OIDFieldName & "=" & pFeature.OID & " of " & pDataset.AliasName)
                    ' oRaster is the finest raster chosen above, or Nothing when no raster
                    ' layer was chosen.
                    bResult = ep.ExtParametersByFeatureG(pFeature, oRaster, cRelatedFields, sErrMsg, cParams, cDataAssign, Nothing, Nothing, "")
                    ' A failing feature is only logged; the loop goes on, and the final
                    ' message reports errors.
                    If Not bResult Then
                        bSuccess = bResult
                        ApConfigBasic.write2Log("GetWSHParamsG,-763 OID=" & pFeature.OID & " has err:" & sErrMsg, False)
                    Else
                        If (ApConfigBasic.ProgDebugLevel And DType.timing) = DType.timing Then
                            ApConfigBasic.write2Log("Processing OID=" & pFeature.OID, False, timStart)
                        End If
                    End If

                    pFeature = pFeatureCursor.NextFeature
                Loop

            Else
                GetWSHParamsG = 1
                Return GetWSHParamsG
            End If 'pmgr nothing
            Dim sResultMsg As String
            ' MSG is read from cDataAssign after the loop and shown before the completion
            ' message.
            sResultMsg = cDataAssign.GetValueString("MSG", "")
            If Trim(sResultMsg) <> "" Then
                MsgBox(sResultMsg, vbOKOnly, m_caption)
            End If

            If bSuccess Then
                sResultMsg = m_caption & " successfully completed."
            Else
                sResultMsg = m_caption & " completed with errors."
            End If
            m_pProgmgr.SetMsg(sResultMsg & " dt=" & ApConfigBasic.GetDSMsg(timStart))
            MsgBox(sResultMsg, vbOKOnly, m_caption)
            GetWSHParamsG = 0
            bAbort = False
        Catch ex As Exception
            MsgBox("GetWSHParamsG:" & ex.ToString, vbOKOnly, m_caption)
            GetWSHParamsG = 1
            bAbort = True
            Return GetWSHParamsG
        Finally
            ' Runs on every exit, including returns made before the session was set up; bAbort
            ' is True only when an exception reached the Catch block.
            pGpUtilitiesEx.CleanupEditSession(bAbort)

            'reset feature selection
            If Not pFLayer Is Nothing AndAlso Not cSelectionSet Is Nothing Then
                ' Reassigning the saved selection and raising SelectionChanged redraws the map
                ' with the selection as it was before the run.
                CType(pFLayer, IFeatureSelection).SelectionSet = cSelectionSet
                CType(m_pMap, ISelectionEvents).SelectionChanged()
                m_pMxDoc.ActiveView.Refresh()
            End If
            cParas = Nothing
            If Not pFeatureCursor Is Nothing Then
                ' Releases the ArcObjects cursor now instead of waiting for garbage
                ' collection, which frees its hold on the feature class.
                Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If

            ep = Nothing
            param_lyr = Nothing
            pLayer = Nothing
            cLayers = Nothing
            cParamFields = Nothing
            cRelatedFields = Nothing
            pApFld = Nothing

            If Not pDataset Is Nothing Then
                Runtime.InteropServices.Marshal.ReleaseComObject(pDataset)
                pDataset = Nothing
            End If
            pFLayer = Nothing
            pFDataset = Nothing
            pFeature = Nothing
            cSelectionSet = Nothing
            cDataAssign = Nothing 'again reinitiallizing as the same dcollection,shuold be dependent only on the task

            pRasterLayer = Nothing
            pGeoDataset = Nothing
            oRaster = Nothing
            cParams = Nothing
            If Not pMouseCursor Is Nothing Then
                pMouseCursor.SetCursor(1)
            End If
        End Try
        Return GetWSHParamsG
    End Function

    ''' <summary>
    ''' Returns Nothing when the field has no additional params, when the key is absent, or on
    ''' any exception.
    ''' </summary>
    Private Function GetAssociatedApLayer(ByRef pApFld As ApField, ByRef cApLayers As ApLayers, _
                Optional ByRef ApLayerKeyName As String = "APLAYER") As ApLayer
        Try

            If Not pApFld Is Nothing Then
                Dim ds As dCollection
                ds = pApFld.GetAdditionalParams
                Dim sApLayerKeyName As String
                If Not ds Is Nothing Then
                    ' Because the key is ByRef, a caller passing an empty variable gets it set
                    ' to "APLAYER".
                    If ApLayerKeyName = "" Then
                        ApLayerKeyName = "APLAYER"
                    End If
                    ' A missing key gives "", which is then looked up by TagName and by name.
                    sApLayerKeyName = ds.GetValueString(ApLayerKeyName, "")
                    'GetApLayerBy TagName matches the name to the key
                    'whereas Get ApLayer will match the name only
                    GetAssociatedApLayer = cApLayers.GetApLayerByTagName(sApLayerKeyName)
                    If GetAssociatedApLayer Is Nothing Then GetAssociatedApLayer = cApLayers.GetApLayerByName(sApLayerKeyName)
                End If
            End If
        Catch ex As Exception
            GetAssociatedApLayer = Nothing
        End Try
    End Function
End Class
