' Implements a geoprocessing tool that passes batch point features, an optional drainage area
' layer and an optional XML configuration file to ExtractParams.doStreamstatsFlowPathTrace, then
' publishes the resulting 3D polyline Line3D feature class as the output parameter. ParameterInfo
' builds the four parameters and records their positions in the index fields. Validate and
' UpdateParameters keep m_parameters current. Execute reads values at those same indices, resolves
' configured layers and runs the trace. The shared flag m_iInitTool starts at -9999, so
' ParameterInfo first builds cached placeholder layers; the first UpdateParameters call sets it to
' 0, and from then on parameters are rebuilt from the Arc Hydro configuration.
Imports System
Imports System.Collections
Imports System.Xml
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.PRIREFEN.WshpTools

Public Class AHStreamstatsFlowPathTrace
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
    ''' <summary>
    ''' Public identifier strings for the class; none of the members below read them.
    ''' </summary>
    Public Const ClassId As String = "1e078eb4-7398-4321-839c-a366672d7808"
    Public Const InterfaceId As String = "55a9d979-9d24-4a33-818c-8171f7a2c757"
    Public Const EventsId As String = "ed807f4b-67d2-4cac-808a-2eb481f52297"

    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "StreamstatsFlowPathTrace_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext as an Integer; 60060512 is well inside the Integer range, so the
    ''' implicit narrowing never overflows.
    ''' </summary>
    Private m_helpContextID As Long = 60060512
    ''' <summary>
    ''' Shared helper for validation and for packing and unpacking parameter values; ParameterInfo
    ''' recreates it if it is Nothing.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2 = New GPUtilitiesClass
    ''' <summary>
    ''' Holds the definitions from ParameterInfo until UpdateParameters replaces it with the
    ''' caller's parameter values; Execute validates against whichever array it holds.
    ''' </summary>
    Private m_parameters As IArray


    ''' <summary>
    ''' Resolved from the map document when possible, otherwise created by loading
    ''' ArcHydroTools.xml; both ParameterInfo and Execute repeat this resolution.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr

    ''' <summary>
    ''' Node name handed to GetProgMgrInMap and overwritten with the value LoadXml returns when a
    ''' new manager is created.
    ''' </summary>
    Private m_configNodeName As String
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name, set only when the manager was found in the map.
    ''' </summary>
    Private m_ahProjName As String

    ''' <summary>
    ''' Only its AddOutputsToMap setting is read, in Execute.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor = New GeoProcessor

    ''' <summary>
    ''' Parameter positions, assigned in ParameterInfo in the same order the parameters are added:
    ''' batch point 0, output 1, drainage area 2, XML file 3.
    ''' </summary>
    Dim m_drainageareaIndex As Integer
    Dim m_batchpointIndex As Integer
    Dim m_xmlconfigfileIndex As Integer

    Dim m_sessionIDIndex As Integer
    Dim m_networknameIndex As Integer
    Private m_outtracefeaturesIndex As Integer

    Private s As String
    ''' <summary>
    ''' -9999 means placeholder mode, where ParameterInfo builds layers by tag only and caches them;
    ''' 0 means configuration lookups are used and nothing is cached.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cached parameter array from placeholder mode, returned directly on later placeholder-mode
    ''' calls.
    ''' </summary>
    Private m_parametersInit As IArray
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The same string is looked up through the function factory in FullName, so the two must stay
    ''' in step.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "StreamstatsFlowPathTrace"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Streamstats Flow Path Trace"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            'Add a new GPFunctionFactory
            Dim factory As IGPFunctionFactory = New AHGPFunctionFactory()
            Return DirectCast(factory.GetFunctionName("StreamstatsFlowPathTrace"), IName)
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports licensed; the Spatial Analyst license is checked only when Execute starts.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    'This property defines a custom dialog to work with this tool.
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            ' Returning Nothing leaves the standard tool dialog in use.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Only initialized mode touches the configuration; placeholder mode returns the
                ' cached array once one exists.
                If Me.m_iInitTool = 0 Then
                    If m_gpUtilities Is Nothing Then
                        m_gpUtilities = New GPUtilitiesClass
                    End If

                    ' If the map has no manager for this node, a new one loads ArcHydroTools.xml
                    ' from the application path and keeps the node name it reports.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                    If m_apProgMgr Is Nothing Then
                        m_apProgMgr = New ApProgworkMgr()

                        m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If
                Else
                    If Not m_parametersInit Is Nothing Then
                        Return m_parametersInit
                    End If
                End If

                Dim pLayer As ApLayer
                Dim param As IGPParameterEdit3
                Dim outparam As IGPParameterEdit3
                Dim paramsOut As IArray
                Dim pClassName As String
                paramsOut = New ESRI.ArcGIS.esriSystem.Array

                param = New GPParameter
                outparam = New GPParameter
                ' In initialized mode the layer comes from the configuration by its tag; otherwise
                ' a bare ApLayer carrying only the tag is used, so the dialog can open without
                ' reading the configuration.
                If Me.m_iInitTool = 0 Then
                    pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BatchPoint", pClassName, True, ApLayer.ApLayerType.ApWorkSpace, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHas_Off, ApLayer.ApHas.ApHas_Off, Nothing)
                Else
                    pLayer = New ApLayer
                    pLayer.TagName = "BatchPoint"
                    pLayer.LayerType = ApLayer.ApLayerType.ApLayer
                End If
                ' Batch points are the first, required input; every other step of Execute depends
                ' on them.
                param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_batchpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, Me.m_iInitTool)
                paramsOut.Add(param)
                ' Each index must match the Add order above, because Execute and UpdateParameters
                ' read values only by these positions.
                m_batchpointIndex = 0

                If Me.m_iInitTool = 0 Then
                    pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Line3D", pClassName, True, ApLayer.ApLayerType.ApWorkSpace, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHas_Off, ApLayer.ApHas.ApHas_Off, Nothing)
                Else
                    pLayer = New ApLayer
                    pLayer.TagName = "Line3D"
                    pLayer.LayerType = ApLayer.ApLayerType.ApLayer
                End If
                ' Required output for the traced 3D lines, at index 1; unlike the inputs it is
                ' given pClassName instead of an empty string.
                outparam = ApConfigGP.GetGPParameterFromApLayer(pClassName, pLayer, "out_Line3D_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, Me.m_iInitTool)
                paramsOut.Add(outparam)
                m_outtracefeaturesIndex = 1

                If m_iInitTool = 0 Then
                    pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageArea", pClassName, True, ApLayer.ApLayerType.ApWorkSpace, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHas_Off, ApLayer.ApHas.ApHas_Off, Nothing)
                Else
                    pLayer = New ApLayer
                    pLayer.TagName = "DrainageArea"
                    pLayer.LayerType = ApLayer.ApLayerType.ApLayer
                End If
                ' Drainage area is optional, and its value is cleared so no default is proposed.
                param = ApConfigGP.GetGPParameterFromApLayer("", pLayer, "in_drainagearea_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional, Me.m_iInitTool)
                param.Value = Nothing
                paramsOut.Add(param)
                m_drainageareaIndex = 2

                Dim xmlfilter As IGPFileDomain = New GPFileDomain
                xmlfilter.AddType("xml")
                param.Value = Nothing
                ' Optional configuration file, restricted by the domain to the xml extension.
                param = ApConfigGP.GetGPParameterFile(xmlfilter, "", "in_xmlconfig", "Input XML Configuration File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                paramsOut.Add(param)
                m_xmlconfigfileIndex = 3

                ' Only the placeholder set is cached; in initialized mode a fresh array is built
                ' on every call.
                If Not Me.m_iInitTool = 0 Then
                    Me.m_parametersInit = paramsOut
                End If

                Return paramsOut

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Finally
                ' Runs on every exit, including the cached early return, and forces collection and
                ' finalization after the COM-heavy build.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Fills m_parameters lazily, lets UpdateParameters adjust values when asked (which can switch
    ''' modes and replace m_parameters), then validates and passes the messages through
    ''' UpdateMessages.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            If updateValues Then Me.UpdateParameters(paramvalues, envMgr)

            Dim m_messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, m_messages)

            Return m_messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            ' An exception becomes a single error message with code 2 instead of propagating to
            ' the caller.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As IArray, _
        ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
        ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Dim m_messages As IGPMessages
        Dim resFlag As Boolean
        Dim pFromSpatialRef As ISpatialReference  'spatial reference for batch file

        Try

            Dim retMsg As String

            'ensure a valid Spatial Analyst extension license
            RasterHelper.CheckSpatialAnalystLicense(retMsg)

            If Not retMsg = "" Then
                message.AddError(2, retMsg)
                Exit Sub
            End If

            ' Values are only checked here, not updated, so the caller's inputs stay as given.
            m_messages = Me.m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, False, False, envMgr)

            If m_messages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                resFlag = True
            End If

            ' Repeated here so Execute has a manager and project name even when ParameterInfo only
            ' ran in placeholder mode.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr()

                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            ' The first message belongs to the first parameter, the batch points; when it is an
            ' error, the configured BatchPoint layer is packed in as a default.
            If m_messages.GetMessage(0).IsError Then

                'initialize value when batch point not defined
                Dim pParameter As IGPParameter
                Dim retGPValue As IGPValue
                Dim pLayer As ApLayer
                Dim retStr As String
                pParameter = paramvalues.Element(m_batchpointIndex)
                Me.m_gpUtilities.UnpackGPValue(pParameter)
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BatchPoint", retStr, True, ApLayer.ApLayerType.ApWorkSpace, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHas_Off, ApLayer.ApHas.ApHas_Off, Nothing)
                retGPValue = ApConfigGP.GPValueFromApLayer(retStr, pLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(retGPValue, pParameter)

                resFlag = True

            End If

            ' Revalidates after a default was packed in, or after any earlier error, so the check
            ' below sees current messages.
            If resFlag Then m_messages = Me.m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, False, False, envMgr)

            ' Only a remaining error on the batch point parameter stops execution; errors on other
            ' parameters do not stop it here.
            resFlag = False

            If m_messages.GetMessage(0).IsError Then
                message.AddError(2, "in_batchpoint_features not defined properly.")
                resFlag = True
            End If

            If resFlag Then
                Exit Sub
            End If

            ' define variables

            Dim drainareaParam As IGPParameter = paramvalues.Element(m_drainageareaIndex)
            Dim drainareaGPValue As IGPValue = m_gpUtilities.UnpackGPValue(drainareaParam)

            Dim batchpointParam As IGPParameter = paramvalues.Element(m_batchpointIndex)
            Dim batchpointGPValue As IGPValue = m_gpUtilities.UnpackGPValue(batchpointParam)

            ' The batch point spatial reference serves as the source reference when layers are
            ' resolved below; Finally releases it.
            pFromSpatialRef = DirectCast(batchpointGPValue, ESRI.ArcGIS.Geodatabase.IDEGeoDataset).SpatialReference

            Dim outtracefeaturesParam As IGPParameter = paramvalues.Element(Me.m_outtracefeaturesIndex)
            Dim outtracefeaturesGPValue As IGPValue = m_gpUtilities.UnpackGPValue(outtracefeaturesParam)

            Dim xmlconfigfileParam As IGPParameter = paramvalues.Element(m_xmlconfigfileIndex)
            Dim xmlconfigfileGPValue As IGPValue = m_gpUtilities.UnpackGPValue(xmlconfigfileParam)
            Dim xmlConfigfile As String
            ' A supplied configuration file is loaded, and its node name replaces the global
            ' ConfigNodeName for the rest of this run.
            If Not xmlconfigfileGPValue Is Nothing AndAlso Not xmlconfigfileGPValue.IsEmpty AndAlso Not xmlconfigfileGPValue.GetAsText() = "" Then
                xmlConfigfile = xmlconfigfileGPValue.GetAsText()
                ESRI.PRIREFEN.ApHydro.ApConfig.initConfig(xmlConfigfile, False, "Ap", 0, "")
                Dim configNodeName As String = ApConfigWork.GetConfigNodeName(xmlConfigfile)
                ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName = configNodeName
            End If

            ' Without a file-supplied node name, the node name resolved with the manager is used.
            If ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName = "" Then
                ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName = m_configNodeName
            End If

            ' argDic carries options into the trace and results back out; LayerValueCollection
            ' maps each layer tag to its parameter value; inPointApLayers describes the required
            ' shape of each layer.
            Dim argDic As Hashtable = New Hashtable
            Dim LayerValueCollection As Hashtable = New Hashtable
            Dim inPointApLayers As ApLayers = New ApLayers()

            '--------------------------------------------------------------------------------------------------------------
            '-------------------------------ApLayers for inParameters BatchPoint and DrainageArea---------
            '--------------------------------------------------------------------------------------------------------------
            ' In Parameters: 1. BatchPoint 2. DrainageArea (option) 3.XML Config file (option)
            ' Out Parameters: 1. Line3D
            '--------------------------------------------------------------------------------------------------------------

            Dim inputApLayer As ApLayer
            Dim pApFields As ApFields
            Dim pApField As ApField

            ' Batch points must already carry both HYDROID and DRAINID.
            inputApLayer = inPointApLayers.Create("BatchPoint", True)
            pApFields = inputApLayer.Fields
            pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFieldMustExist)
            pApFields.Add(pApField, pApField.TagName)

            pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.ApFieldMustExist)
            pApFields.Add(pApField, pApField.TagName)
            inPointApLayers.Add(inputApLayer, inputApLayer.TagName)
            LayerValueCollection.Add(inputApLayer.TagName, batchpointGPValue)

            ' Drainage area is described only when supplied; there, HYDROID may be absent but
            ' DRAINID must exist.
            If Not drainareaGPValue Is Nothing AndAlso Not drainareaGPValue.IsEmpty AndAlso Not drainareaGPValue.GetAsText() = "" Then
                inputApLayer = inPointApLayers.Create("DrainageArea", True)
                pApFields = inputApLayer.Fields
                pApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.ApFieldMayExist)
                pApFields.Add(pApField, pApField.TagName)
                pApField = pApFields.Create("DRAINID", ApField.ApFieldMustExist.ApFieldMustExist)
                pApFields.Add(pApField, pApField.TagName)
                inPointApLayers.Add(inputApLayer, inputApLayer.TagName)
                LayerValueCollection.Add(inputApLayer.TagName, drainareaGPValue)
            End If


            ' The output is described but not created here: a polyline with Z values whose integer
            ' FEATUREID field must not already exist.
            inputApLayer = inPointApLayers.Create("Line3D", False, ApLayer.ApLayerType.ApLayer, ApLayer.ApLayerCreation.ApDontCreate)
            inputApLayer.ShapeType = esriGeometryType.esriGeometryPolyline
            inputApLayer.HasZ = ApLayer.ApHas.ApHas_On
            pApFields = inputApLayer.Fields
            pApField = pApFields.Create("FEATUREID", ApField.ApFieldMustExist.ApFieldMustNotExist, esriFieldType.esriFieldTypeInteger)
            pApFields.Add(pApField, pApField.TagName)
            inPointApLayers.Add(inputApLayer, inputApLayer.TagName)
            LayerValueCollection.Add(inputApLayer.TagName, outtracefeaturesGPValue)

            Dim ApLayers As ApLayers
            ' Binds each described layer to its parameter value, using the batch point spatial
            ' reference; a returned message stops execution.
            ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName, m_ahProjName, inPointApLayers, LayerValueCollection, retMsg, pFromSpatialRef, "", False)

            If Not retMsg = "" Then
                message.AddError(2, retMsg)
                Exit Sub
            End If

            ' xmlConfigfile stays Nothing when no file was given, and in VB Nothing equals "", so
            ' the key is added only for a supplied file.
            If Not xmlConfigfile = "" Then
                ApConfigBasic.HashtableAddValue(argDic, "XMLCONFIG", xmlConfigfile, False)
            End If

            Dim latlongtypeHash As Hashtable = New Hashtable()
            Dim latlongtypeList() As String = Nothing
            Dim latlongtypeStr As String
            ' GeographicDatumList is split on semicolons, and each entry becomes a key with an
            ' empty value, added from last to first; for example "A;B;C" adds C, then B, then A.
            latlongtypeStr = ApConfigWork.apProgMgr.GetFunctionParam(ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName(), "WshParams", "GeographicDatumList", "", "")
            If Not latlongtypeStr = "" Then
                latlongtypeList = latlongtypeStr.Split(CChar(";"))
                If latlongtypeList.Length > 0 Then
                    For i As Integer = 0 To latlongtypeList.Length - 1
                        ApConfigBasic.HashtableAddValue(latlongtypeHash, latlongtypeList(latlongtypeList.Length - 1 - i), "", False)
                    Next
                End If
            End If
            ' LATLONGTYPE is always passed, even as an empty table when the list is not
            ' configured.
            ApConfigBasic.HashtableAddValue(argDic, "LATLONGTYPE", latlongtypeHash, True)

            Dim geoTransformtionArea As String
            geoTransformtionArea = ApConfigWork.apProgMgr.GetFunctionParam(ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName(), "GlobalPointDelineation", "GeoTransformationArea", "", "")
            ApConfigBasic.HashtableAddValue(argDic, "GeoTransformationArea", geoTransformtionArea, True)

            Dim appVersion As Integer
            ' appVersion is passed at its default of 0; messages from the trace come back through
            ' retMsg and argDic.
            ExtractParams.doStreamstatsFlowPathTrace(ApLayers, ESRI.PRIREFEN.ApHydro.ApConfig.ConfigNodeName(), argDic, appVersion, trackcancel, message, retMsg, Nothing, Nothing)

            Dim pApLayer_Line3D As ApLayer
            Dim pApLayer_PathtoNetwork3D As ApLayer
            Dim pApLayer_IntersectPoint As ApLayer
            pApLayer_Line3D = ApLayers.GetApLayerByTagName("Line3D")
            pApLayer_PathtoNetwork3D = ApLayers.GetApLayerByTagName("PathtoNetwork3d")
            pApLayer_IntersectPoint = ApLayers.GetApLayerByTagName("IntersectPoint")

            ' The output parameter is repointed and the layer added only when the utilities allow
            ' adding to the map; otherwise the parameter keeps its original value.
            If m_gpUtilities.CanAddToMap Then
                ' The output becomes a feature layer value built from the full path of the Line3D
                ' feature class; it is drawn with configured symbology only when AddOutputsToMap
                ' is set.
                outtracefeaturesGPValue = m_gpUtilities.CreateParameterValue(pApLayer_Line3D.FullDataPathFC, New GPFeatureLayerType(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(outtracefeaturesGPValue, outtracefeaturesParam)
                If m_geoProcessor.AddOutputsToMap = True Then
                    m_gpUtilities.AddToMap(outtracefeaturesGPValue, pApLayer_Line3D.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer_Line3D)
                End If
                outtracefeaturesParam.Value.SetAsText(pApLayer_Line3D.FullDataPathFC)
            End If

            Dim myKey As Object
            ' Messages are concatenated in this order: retMsg, then argDic's RETURNMSG, then the
            ' RETURNMSG of each nested table, for example "A" then "B" gives "AB"; nested tables
            ' follow the Hashtable's key order, and LATLONGTYPE is one of them.
            If Not (argDic Is Nothing) Then
                If retMsg = "" Then
                    retMsg = ApConfigBasic.HashtableGetString(argDic, "RETURNMSG", "")
                Else
                    retMsg = retMsg & ApConfigBasic.HashtableGetString(argDic, "RETURNMSG", "")
                End If

                For Each myKey In argDic.Keys
                    If TypeOf (ApConfigBasic.HashtableGetValue(argDic, myKey, Nothing, True)) Is Hashtable Then
                        Dim subHash As Hashtable = ApConfigBasic.HashtableGetValue(argDic, myKey, Nothing, True)
                        If retMsg = "" Then
                            retMsg = ApConfigBasic.HashtableGetString(subHash, "RETURNMSG", "")
                        Else
                            retMsg = retMsg & ApConfigBasic.HashtableGetString(subHash, "RETURNMSG", "")
                        End If
                    End If
                Next
            End If
            'service web executes failed even it is succeeded. so just give message to service.
            If Not retMsg = "" Then
                message.AddError(2, retMsg)
            End If

        Catch ex As Exception
            ' Any failure is reported with the full exception text, including the stack trace.
            message.AddError(2, ex.ToString)
        Finally
            ' Runs on every exit path, so the spatial reference taken from the batch points is
            ' released even after an error.
            If Not (pFromSpatialRef Is Nothing) Then
                Marshal.ReleaseComObject(pFromSpatialRef)
                pFromSpatialRef = Nothing
            End If

        End Try

    End Sub

    ''' <summary>
    ''' This member and those below named with a trailing 1 are bound to no interface and have empty
    ''' bodies, so each returns its type's default value.
    ''' </summary>
    Private ReadOnly Property _IGPFunction2_DisplayName1() As String
        Get

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, _
        ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
        ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)

    End Sub

    Private ReadOnly Property _IGPFunction2_FullName1() As IName
        Get

        End Get
    End Property

    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object

    End Function

    Private ReadOnly Property _IGPFunction2_HelpContext1() As Integer
        Get

        End Get
    End Property

    Private ReadOnly Property _IGPFunction2_HelpFile1() As String
        Get

        End Get
    End Property

    Public Function IsLicensed1() As Boolean

    End Function

    Private ReadOnly Property _IGPFunction2_MetadataFile1() As String
        Get

        End Get
    End Property

    Private ReadOnly Property _IGPFunction2_Name1() As String
        Get

        End Get
    End Property

    'This property defines a custom dialog to work with this tool.
    Private ReadOnly Property _IGPFunction2_DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get

        End Get
    End Property

    Private ReadOnly Property _IGPFunction2_ParameterInfo1() As IArray
        Get

        End Get
    End Property

    ''' <summary>
    ''' The messages from InternalValidate are left as they are; an exception during the check is
    ''' only written to the log.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        Try

            If CType(Messages, IGPMessage).IsError Then
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Dim i As Integer
        Dim m_parameter As IGPParameter
        Dim m_parameter3 As IGPParameter3
        Dim m_gpvalue As IGPValue

        Try

            ' Runs once: switches to initialized mode and rebuilds the parameter definitions from
            ' the configuration.
            If Me.m_iInitTool <> 0 Then
                Me.m_iInitTool = 0
                m_parameters = Me.ParameterInfo

                If Not m_parameters Is Nothing Then
                    ' Copies each configured default's text into the caller's parameters in order,
                    ' stopping at the first parameter that already has text; for example, if the
                    ' batch point is empty but the output has text, only the batch point is
                    ' filled.
                    For i = 0 To (m_parameters.Count - 1)
                        m_parameter3 = paramvalues.Element(i)
                        Dim m_gpStringvalue As IGPValue = m_gpUtilities.UnpackGPValue(m_parameter3)
                        If Not m_gpStringvalue.GetAsText() = "" Then Exit For
                        m_parameter = m_parameters.Element(i)
                        m_gpvalue = m_gpUtilities.UnpackGPValue(m_parameter)
                        m_gpStringvalue.SetAsText(m_gpvalue.GetAsText())
                        m_gpUtilities.PackGPValue(m_gpStringvalue, m_parameter3)
                    Next
                End If
            End If

            ' From here on, m_parameters is the caller's array, which Execute validates against.
            m_parameters = paramvalues

            Dim pParameter As IGPParameter = paramvalues.Element(m_batchpointIndex)
            Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(pParameter)
            ' Without batch points there is nothing to derive output properties from, so the
            ' output is left untouched.
            If pValue.IsEmpty Then Exit Sub ' no data
            Dim pOutParameter As IGPParameter
            pOutParameter = paramvalues.Element(m_outtracefeaturesIndex)
            pValue = m_gpUtilities.UnpackGPValue(pParameter)
            Dim pOutGPValue As IGPValue = m_gpUtilities.UnpackGPValue(pOutParameter)
            ' Output properties are derived from the batch point value and the environment, then
            ' packed back into the output parameter.
            ApConfigGP.UpdateOutputProperties(pEnvMgr, pValue, pOutGPValue)
            m_gpUtilities.PackGPValue(pOutGPValue, pOutParameter)

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As IGPMessages

    End Function

End Class
