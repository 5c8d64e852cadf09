Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' Geoprocessing tool that batch-delineates global watersheds from outlet points. Layer names,
''' fields and the default node name come from the Arc Hydro XML configuration, not from constants
''' in this class.
''' </summary>
Public Class AHStreamstatsGlobalWatershedDelineation

    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Private m_geoProcessor As Geoprocessing.GeoProcessor = New Geoprocessing.GeoProcessor
    Private m_gpUtilities As Geoprocessing.IGPUtilities2
    Private m_parameters As IArray
    Private m_metaDataFile As String = "StreamstatsGlobalWatershedDelineation_archydro.xml"
    Private m_helpContextID As Long = 60060506

    Private m_ahdName As String
    Private m_ahProjName As String

    'the apProgMgr is used pass in the node name so that this toolbox is not restricted to only use the default ArcHydroTools.xml configuration file. 
    ' A customized config file can be supplied by the user. 
    '
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String

    ''' <summary>
    ''' These indexes must match the order in which ParameterInfo adds parameters to the array.
    ''' Validate, UpdateParameters and Execute read paramvalues only through them.
    ''' </summary>
    Private m_batchPointIndex As Integer
    Private m_CUJunctionIndex As Integer
    Private m_CUEdgeIndex As Integer
    Private m_CUPolygonIndex As Integer
    Private m_DataPathIndex As Integer
    Private m_watershedIndex As Integer
    Private m_watershedPointIndex As Integer
    Private m_clearfeaturesIndex As Integer
    Private m_xmlconfigfileIndex As Integer
    Private m_sessionIDIndex As Integer
    Private m_storelocalwshrasterIndex As Integer

    ''' <summary>
    '''  the name as it appears within a model or script
    ''' </summary>
    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            ' This string is also the key FullName passes to the function factory, so renaming the
            ' tool changes that lookup.
            Return "StreamstatsGlobalWatershedDelineation"
        End Get
    End Property
    ''' <summary>
    ''' the display name as it appears within a dialog
    ''' </summary>
    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Streamstats Global Watershed Delineation"
        End Get
    End Property

    ''' <summary>
    ''' the full name includes in addition to name (or displayname),  the toolbox name
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction2.FullName
        Get
            Dim nameObject As IName

            ' The name object is resolved through the factory by Name, not built here, so the
            ' toolbox and the tool stay tied to one registration.
            Dim pfactory As IGPFunctionFactory = New AHGPFunctionFactory
            'Get the name object from the factory.
            nameObject = pfactory.GetFunctionName(Name)
            Return nameObject
        End Get
    End Property
    ''' <summary>
    ''' Provides a custom renderer;Return Nothing if not provided
    ''' </summary>
    ''' <param name="pParam"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRenderer(ByVal pParam As Geoprocessing.IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function


    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return ApConfig.AppPath + "arc_hydro_toolbox.chm"
        End Get
    End Property
    ''' <summary>
    ''' if no license is necessary, just return true
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        Return True
    End Function
    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Provides a custom property page summary.
    ''' </summary>
    ''' <remarks>The summary information needs to be initialized somewhere.</remarks>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' you have to re-write the parameter info based on the config file later, but you have
    ''' to have some code here so that it will compile properly
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction2.ParameterInfo
        Get
            Try

                ' Created lazily because ParameterInfo may be the first member called; Validate
                ' relies on m_gpUtilities being set by this getter.
                If (m_gpUtilities Is Nothing) Then
                    m_gpUtilities = New Geoprocessing.GPUtilitiesClass
                End If

                ' parameters ----------------------------------------------------------------
                'since function paramters might change from run to run
                'it will be reloaded at runtime based on the xml configuration parameter value

                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' No ProgMgr in the map means the default ArcHydroTools.xml from the application
                ' folder is loaded. m_configNodeName is then replaced by the node that LoadXml
                ' returns. On this path m_ahProjName keeps whatever value it already had.
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr()
                    m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If


                Dim parameterArray As IArray = New ArrayClass
                Dim parameter As Geoprocessing.IGPParameterEdit3
                Dim gPParameterCopy As Geoprocessing.IGPParameterEdit3
                Dim apLayer As ApLayer
                Dim tmpName As String = Nothing

                parameter = New Geoprocessing.GPParameterClass
                gPParameterCopy = New Geoprocessing.GPParameterClass

                ' batch point
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BatchPoint", tmpName, True)
                ' The batch point input gets an empty default name. The outputs below take tmpName
                ' from their config layer.
                parameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_batchpoint_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(parameter)
                ' Each index is assigned right after its Add, so the value equals the parameter's
                ' position in parameterArray.
                m_batchPointIndex = 0 ' indexing

                ' drainage area polygon
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", tmpName, True)
                parameter = ApConfigGP.GetGPParameterFromApLayer(tmpName, apLayer, "out_globalwatershed_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(parameter)
                m_watershedIndex = 1 ' indexing

                ' drainage area point
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershedPoint", tmpName, True)
                parameter = ApConfigGP.GetGPParameterFromApLayer(tmpName, apLayer, "out_globalwatershedpoint_features", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(parameter)
                m_watershedPointIndex = 2 ' indexing

                'The XML configuration file - input 
                Dim xmlDomain As IGPFileDomain = New GPFileDomainClass
                xmlDomain.AddType("xml")
                parameter = ApConfigGP.GetGPParameterFile(xmlDomain, "", "in_xmlconfig", "Input XML Configuration File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parameterArray.Add(parameter)
                m_xmlconfigfileIndex = 3 ' indexing

                'clear existing outputs
                parameter = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("CLEARFEATURES_YES", "CLEARFEATURES_NO"), False, "clear_features", "Clear Existing Features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parameterArray.Add(parameter)
                m_clearfeaturesIndex = 4 ' indexing

                ' session id
                parameter = ApConfigGP.GetGPParameterString("", "in_sessionID", "Session ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                parameterArray.Add(parameter)
                m_sessionIDIndex = 5

                Return parameterArray
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' GC.Collect is used to trigger a full garbage collection which will release all lose com objects in memeory
                GC.Collect()
                ' The GC.WaitForPendingFinalizer method instructs the main thread to suspend until all objects with finalizer have called since Finalize was called 
                ' on these objects when the Garbage Collection was triggered; otherwise, the underlying COM objects might not be released properly. 
                GC.WaitForPendingFinalizers()

            End Try

        End Get

    End Property

    ''' <summary>
    ''' Validate method is executed after the UpdateParameters method, It verifies the parameters
    ''' and show error messages in the GP widget that runs the tool
    ''' </summary>

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction2.Validate
        Try
            ' The parameter definitions are built once and then reused across validations.
            If (m_parameters Is Nothing) Then m_parameters = ParameterInfo
            ' After UpdateParameters runs, m_parameters refers to the paramvalues array passed in
            ' here, not the array built by ParameterInfo.
            If (updateValues) Then UpdateParameters(paramvalues, envMgr)
            Dim messages As Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, messages)
            Return messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function


    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Try
            m_parameters = paramvalues

            ' update the terget file geodatabase the user wants

            Dim catalogPath As Geoprocessing.IGPParameter = paramvalues.Element(m_CUPolygonIndex)
            Dim pv As Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(catalogPath)

            ' update the output parameters
            ' GlobalWatershed
            Dim outparameter As Geoprocessing.IGPParameter = paramvalues.Element(m_watershedIndex)
            Dim gpValue As Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(outparameter)

            ' define the output layers and their fields
            Dim apFlds As ApLayers = New ApLayers

            ' These field lists mark every field as required on the output layers. Each field is
            ' keyed by its TagName, so a tag can appear once per layer.
            Dim apLyrGlobalWshd As ApLayer = apFlds.Create("GlobalWatershed")
            With apLyrGlobalWshd.Fields
                Dim apFld As ApField = .Create("HYDROID", ApField.ApFieldMustExist.ApFldMustExistYes)
                .Add(apFld, apFld.TagName)
                apFld = .Create("DRAINID", ApField.ApFieldMustExist.ApFldMustExistYes)
                .Add(apFld, apFld.TagName)
                apFld = .Create("NAME", ApField.ApFieldMustExist.ApFldMustExistYes)
                .Add(apFld, apFld.TagName)
                apFld = .Create("DESCRIPTION", ApField.ApFieldMustExist.ApFldMustExistYes)
                .Add(apFld, apFld.TagName)
                apFld = .Create("GLOBALWSHD", ApField.ApFieldMustExist.ApFldMustExistYes)
                .Add(apFld, apFld.TagName)
                apFld = .Create("RELATEDOIDS", ApField.ApFieldMustExist.ApFldMustExistYes)
                .Add(apFld, apFld.TagName)
                apFld = .Create("WARNINGMSG", ApField.ApFieldMustExist.ApFldMustExistYes)
                .Add(apFld, apFld.TagName)
                apFld = .Create("ExcludeCode", ApField.ApFieldMustExist.ApFldMustExistYes)
                .Add(apFld, apFld.TagName)
                apFld = .Create("ExcludeReason", ApField.ApFieldMustExist.ApFldMustExistYes)
                .Add(apFld, apFld.TagName)
            End With
            apFlds.Add(apLyrGlobalWshd, apLyrGlobalWshd.TagName)


            Dim apLyrGlobalWshdPt As ApLayer = apFlds.Create("GlobalWatershedPoint")
            With apLyrGlobalWshdPt.Fields
                Dim apFld As ApField = .Create("HYDROID", ApField.ApFieldMustExist.ApFldMustExistYes)
                .Add(apFld, apFld.TagName)
                apFld = .Create("DRAINID", ApField.ApFieldMustExist.ApFldMustExistYes)
                .Add(apFld, apFld.TagName)
                apFld = .Create("NAME", ApField.ApFieldMustExist.ApFldMustExistYes)
                .Add(apFld, apFld.TagName)
                apFld = .Create("DESCRIPTION", ApField.ApFieldMustExist.ApFldMustExistYes)
                .Add(apFld, apFld.TagName)
            End With
            apFlds.Add(apLyrGlobalWshdPt, apLyrGlobalWshdPt.TagName)

            Dim rasterParameter As Geoprocessing.IGPParameter = paramvalues.Element(m_watershedIndex)
            Dim rasterGPValue As Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(rasterParameter)
            ' An empty output value is left untouched, so the user's choice is never overwritten
            ' before a name is given.
            If Not rasterGPValue.IsEmpty Then

                apLyrGlobalWshd = apFlds.GetApLayerByTagName("GlobalWatershed")
                ApConfigGP.UpdateGPParameterWithFields(rasterParameter, ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLyrGlobalWshd.TagName))
                If Not pv.IsEmpty Then
                    ' Only the location and environment properties follow pv; the output's own
                    ' name is kept.
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pv, rasterGPValue) ' don't update the file name
                    m_gpUtilities.PackGPValue(rasterGPValue, rasterParameter)
                End If
            End If

            rasterParameter = paramvalues.Element(m_watershedPointIndex)
            rasterGPValue = m_gpUtilities.UnpackGPValue(rasterParameter)
            If Not rasterGPValue.IsEmpty Then

                apLyrGlobalWshdPt = apFlds.GetApLayerByTagName("GlobalWatershedPoint")
                Dim pApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, apLyrGlobalWshdPt.TagName)
                ApConfigGP.UpdateGPParameterWithFields(rasterParameter, pApLayer)
                'update output properties
                If Not pv.IsEmpty Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, pv, rasterGPValue) 'don't update file name
                    m_gpUtilities.PackGPValue(rasterGPValue, rasterParameter)
                End If
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Digitize the simple logic in UpdateMessages
    ''' </summary>
    ''' <param name="paramvalues"></param>
    ''' <param name="pEnvMgr"></param>
    ''' <param name="Messages"></param>
    ''' <remarks></remarks>
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As Geodatabase.IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            Dim msg As Geodatabase.IGPMessage = Messages
            ' An error message stops further processing; nothing else is added here.
            If (msg.IsError()) Then Return

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Digitize the simple logic in Execute
    ''' </summary>
    ''' <param name="paramvalues"></param>
    ''' <param name="trackcancel"></param>
    ''' <param name="envMgr"></param>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements IGPFunction2.Execute
        Dim pSpRef As Geometry.ISpatialReference = Nothing

        Try
            Dim errReason As String = ""
            'check spatial analyst - we will need it
            RasterHelper.CheckSpatialAnalystLicense(errReason)
            If Not errReason = "" Then
                message.AddError(2, errReason)
                Return
            End If

            Dim messages As Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim maxSeverity As Long = messages.MaxSeverity
            If maxSeverity = Geodatabase.esriGPMessageSeverity.esriGPMessageSeverityError Then
                message.AddError(2, "One or more parameters are not valid.")
                Return
            End If


            ' Prepare the Ap progMgr
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml") 'If a configuration node name is passed in, the ApProgWorkMgr will be using this config file in the map

            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr()
                m_ahdName = ApConfig.AppPath() + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim tmpDebug As Integer = ApConfigBasic.ProgDebugLevel

            ' hashtable: 1. XMLCONFIG (string) 2. sessionID (string) - if XML is specified SessionTimestamp
            ' Input Batch point feature <-- defines the batch outlet points
            Dim parameter As Geoprocessing.IGPParameter = paramvalues.Element(m_batchPointIndex)
            Dim in_gpValue As Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(parameter)

            ' input session ID
            parameter = paramvalues.Element(m_sessionIDIndex)
            Dim sess_gpValue As Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(parameter)

            'clear features
            parameter = paramvalues.Element(m_clearfeaturesIndex)
            Dim clearFeaturesValue As Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(parameter)
            Dim clearFeatures As Boolean
            ' Only the exact text "true" enables clearing; empty or any other text means existing
            ' features are kept.
            If clearFeaturesValue.IsEmpty Then
                clearFeatures = False
            ElseIf clearFeaturesValue.GetAsText = "true" Then
                clearFeatures = True
            Else : clearFeatures = False
            End If

            ' Other input parameters that are not used (not store local watershed raster ):
            Dim storelocalwshraster As Boolean = False

            ' retrieve the target file geodatabase for output parameters
            '---------
            Dim outparameter As Geoprocessing.IGPParameter = paramvalues.Element(m_watershedIndex)
            Dim out_gpValue As Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(outparameter)

            ' target filegeodatabase
            Dim outPointParameter As Geoprocessing.IGPParameter = paramvalues.Element(m_watershedPointIndex)
            Dim out_batchpoint_gpValue As Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(outPointParameter)

            ' the XML configuration file for setting up GetProgMgr() to replace the m_apProgMgr 
            parameter = paramvalues.Element(m_xmlconfigfileIndex)
            Dim in_xmlconfig_gpValue As Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(parameter)
            Dim xmlConfigFile As String
            ' xmlConfigFile stays Nothing when no path is given.
            If Not in_xmlconfig_gpValue.IsEmpty Then
                If in_xmlconfig_gpValue.GetAsText() <> "" Then
                    xmlConfigFile = in_xmlconfig_gpValue.GetAsText()
                End If
            End If

            ' Use ApConfigBasic.HashtableAddValue() instead of typying in constants
            Dim pTblValue As New Hashtable ' key is the ApLayer and the value is the input gpvalue from the UI

            'update the ApLayer to include related params before passing to DelinateGlobalWatershed
            Dim pApLayers As New ApLayers
            Dim pApLayer As ApLayer
            Dim pApFld As ApField
            'add batch point
            pApLayer = pApLayers.Create("BatchPoint", True)
            With pApLayer.Fields
                pApFld = .Create("NAME", ApField.ApFieldMustExist.ApFldMustExistNo)
                .Add(pApFld, pApFld.TagName)
                pApFld = .Create("DESCRIPTION", ApField.ApFieldMustExist.ApFldMustExistNo)
                .Add(pApFld, pApFld.TagName)
                pApFld = .Create("SNAPON", ApField.ApFieldMustExist.ApFldMustExistNo)
                .Add(pApFld, pApFld.TagName)
                pApFld = .Create("BATCHDONE", ApField.ApFieldMustExist.ApFldMustExistNo)
                .Add(pApFld, pApFld.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            pTblValue.Add(pApLayer.TagName, in_gpValue)


            ' In VB a string that is Nothing compares equal to "", so the configuration is
            ' re-initialised only when a path was actually supplied.
            If xmlConfigFile <> "" Then ApConfig.initConfig(xmlConfigFile, False)
            ' The configuration's node name falls back to this tool's node only when none is set
            ' yet.
            If ApConfig.ConfigNodeName("") = "" Then ApConfig.ConfigNodeName("") = m_configNodeName


            Dim funcParamNode As Xml.XmlNode = ApConfigWork.apProgMgr.GetFunctionParamNode(ApConfig.ConfigNodeName(""), "GlobalPointDelineation", ApConfigWork.K_LayersNode & "[@TagName='TargetLayers']")
            ' When the TargetLayers node is missing, only the batch point layer is passed on.
            If Not funcParamNode Is Nothing Then
                Dim targetLayers As ApLayers = ApConfigWork.apProgMgr.GetApLayers(funcParamNode, "TagName")
                pApLayer = targetLayers.GetApLayerByTagName("GlobalWatershed")
                ' Target layers from the configuration are switched to outputs: they may be
                ' created, and every configured field is made required.
                pApLayer.CanCreate = ApLayer.ApLayerCreation.ApLayerCanCreateNotEmpty
                pApLayer.ForInput = False
                For Each pApFld In pApLayer.Fields.Values
                    pApFld.MustExist = ApField.ApFieldMustExist.ApFldMustExistYes
                Next
                pApLayers.Add(pApLayer, pApLayer.TagName)
                pTblValue.Add(pApLayer.TagName, out_gpValue)
                ' this is a point
                pApLayer = targetLayers.GetApLayerByTagName("GlobalWatershedPoint")
                pApLayer.CanCreate = ApLayer.ApLayerCreation.ApLayerCanCreateNotEmpty
                pApLayer.ForInput = False
                For Each pApFld In pApLayer.Fields.Values
                    pApFld.MustExist = ApField.ApFieldMustExist.ApFldMustExistYes
                Next
                pApLayers.Add(pApLayer, pApLayer.TagName)
                pTblValue.Add(pApLayer.TagName, out_batchpoint_gpValue)
            End If
            ' In this instance, the target geodatabase is in cuedge and cujunction parameters 
            pSpRef = CType(in_gpValue, IDEGeoDataset).SpatialReference
            ' define in_gpValue first before passing it here so that we can set the proper spatial reference - an unknown one.
            Dim messageIn As String = ""
            Dim pLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pTblValue, messageIn, pSpRef)
            ' A non-empty message from layer resolution stops the run before any delineation.
            If messageIn <> "" Then
                message.AddError(2, messageIn) ' append it back at the end
                Return
            End If

            ' put the additional parameters into the hashtable
            Dim parameters As New Hashtable()
            If xmlConfigFile <> "" Then
                ApConfigBasic.HashtableAddValue(parameters, "XMLCONFIG", xmlConfigFile)
            End If

            ' Example: an empty ID becomes "AH" followed by 14 digits of local time (year, month,
            ' day, hour, minute, second). An ID such as "123" becomes "Tmp_123", so a supplied ID
            ' never starts with a digit.
            Dim sessionID As String = Trim(sess_gpValue.GetAsText())
            If sessionID = "" Then
                ' The time stamp has one-second resolution, so two runs started within the same
                ' second get the same ID.
                sessionID = "AH" + Now.ToString("yyyyMMddHHmmss")
            Else
                If IsNumeric(Left(sessionID, 1)) Then sessionID = "Tmp_" & sessionID
            End If
            ApConfigBasic.HashtableAddValue(parameters, "SessionTimeStamp", sessionID)
            ' following for debugging only
            If storelocalwshraster Then ApConfigBasic.HashtableAddValue(parameters, "SAVEWSHGR", "1")
            'Add hashtable value for GeoTransformationArea = geographic
            Dim geoTransformArea As String = ApConfigWork.apProgMgr.GetFunctionParam(ApConfig.ConfigNodeName(""), "GlobalPointDelineation", "GeoTransformationArea")
            ApConfigBasic.HashtableAddValue(parameters, "GeoTransformationArea", geoTransformArea, True)

            Dim description As String = ""
            Dim debugLevel As Integer = ApConfigBasic.ProgDebugLevel
            Dim recCnt As Integer ' returned back to the caller 
            ' recCnt, description and messageIn are filled by the call. messageIn is reused here,
            ' so any earlier text would carry into the later check.
            Dim addMessage As String = ArcHydroOp.DelineateGlobalWatershedBatch(pLayers, m_configNodeName, clearFeatures, debugLevel, trackcancel, message, messageIn, Nothing, parameters, recCnt, description)
            'the addMessage returned back from DelineateGlobalWatershedBatch will include the split warning message.

            If addMessage <> "" Then
                message.AddMessage(addMessage)
            End If
            If description <> "" Then
                message.AddWarning(description)
            End If
            If messageIn <> "" Then
                ' messageIn counts as a failure only when recCnt is above zero. With zero records
                ' the message is ignored and the outputs are still published.
                If recCnt > 0 Then
                    message.AddError(2, messageIn)
                    Return
                End If
            End If

            'add the valid outputs to the map
            If m_gpUtilities.CanAddToMap Then

                ' The output path will be used to transfer the reference to the output data to the parameter value later.

                pApLayer = pLayers.GetApLayerByTagName("GlobalWatershed")
                ' The output parameter is repointed at the feature class actually written, which
                ' may differ from the path the user typed.
                out_gpValue = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New Geoprocessing.GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)

                ' Packing happens even when outputs are not added to the map, so downstream model
                ' steps still receive the real path.
                m_gpUtilities.PackGPValue(out_gpValue, outparameter)
                If m_geoProcessor.AddOutputsToMap Then
                    m_gpUtilities.AddToMap(out_gpValue, pApLayer.Name, False, Nothing)
                    ' Symbology is applied after AddToMap because the layer has to be in the map
                    ' first.
                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                End If
                ' Note: the following code must be executed after the output has been displayed otherwise, you won't see the displayed name of the output
                outparameter.Value.SetAsText(pApLayer.FullDataPathFC)

                pApLayer = pLayers.GetApLayerByTagName("GlobalWatershedPoint")
                out_batchpoint_gpValue = m_gpUtilities.CreateParameterValue(pApLayer.FullDataPathFC, New Geoprocessing.GPFeatureLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)

                m_gpUtilities.PackGPValue(out_batchpoint_gpValue, outPointParameter)
                If m_geoProcessor.AddOutputsToMap Then
                    m_gpUtilities.AddToMap(out_batchpoint_gpValue, pApLayer.Name, False, Nothing)
                    ApConfigGP.ApplySymbology(m_apProgMgr, pApLayer)
                End If
                ' Note: the following code must be executed after the output has been displayed otherwise, you won't see the displayed name of the output
                outPointParameter.Value.SetAsText(pApLayer.FullDataPathFC)

            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' Both the log and the tool messages receive the full exception text, including the
            ' stack trace.
            message.AddError(2, ex.ToString)
        Finally

            ' The spatial reference is a COM object and is released explicitly on every path,
            ' including early returns.
            If Not pSpRef Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpRef)
                pSpRef = Nothing
            End If

        End Try


    End Sub

End Class
