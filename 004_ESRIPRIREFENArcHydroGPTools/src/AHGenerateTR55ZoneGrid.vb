Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.PRIREFEN.ApFramework
Imports System.IO
Imports System.Collections
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr

#Region "GenerateTR55ZoneGrid"

''' <summary>
''' Geoprocessing tool that builds the TR-55 zone grid. The framework calls the explicit IGPFunction
''' wrappers at the bottom, which forward to the public members here. UpdateParameters and
''' UpdateMessages implement IGPFunction2 directly.
''' </summary>
Public Class AHGenerateTR55ZoneGrid
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    'Private Declarations
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created only in ParameterInfo. Validate, UpdateParameters and Execute all call it, so
    ''' ParameterInfo must have run before any of them.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    Private m_metaDataFile As String
    Private m_helpContextID As Long
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' These indexes are assigned only in ParameterInfo and stay 0 until it runs. Each one must
    ''' equal the position at which its parameter is added to the array there. Validate,
    ''' UpdateParameters and Execute read paramvalues through them.
    ''' </summary>
    Private m_drainageAreaIndex As Integer
    Private m_demIndex As Integer
    Private m_overlandDistIndex As Integer
    Private m_TR55ZoneIndex As Integer
    Private m_hydroEdgeIndex As Integer
    Private m_channelBufferIndex As Integer

    'Class constructor
    Sub New()

        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
        m_metaDataFile = "GenerateTR55ZoneGrid_archydro.xml"
        m_helpContextID = 60060404

    End Sub

#Region "IGPFunction Members"

    ''' <summary>
    ''' Used as the key for the function factory lookup and for the config lookup of the overland
    ''' distance default. It must match the factory registration.
    ''' </summary>
    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            'Name of the gp function. Should not have spaces
            '  If used as a commandline function the name cannot 
            '  include any spaces

            Name = "GenerateTR55ZoneGrid"

        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get

            ' Localized name. If localization is not required then return name
            DisplayName = "Generate TR55 Zone Grid"

        End Get
    End Property

    ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get

            ' QI agiEnumName object
            Dim pName As ESRI.ArcGIS.esriSystem.IName

            Dim pFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
            ' The factory resolves this tool's name object from Name.
            pFactory = New AHGPFunctionFactory

            'pass out the IName of the agiEnumGPFunctionName object
            pName = pFactory.GetFunctionName(Name)
            Return pName

        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied here. Execute applies the renderer through
    ''' ApConfigGP.SetRenderer after adding the output to the map.
    ''' </summary>
    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

        Return Nothing

    End Function

    ''' <summary>
    ''' The stored Long fits in an Integer, so CInt does not overflow.
    ''' </summary>
    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            'This object returns the AO HelpContext so we make it possible 
            'for the calling application to access help from the application level.
            HelpContext = CInt(m_helpContextID)

        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            'Returns the path to the help file. This should not include 
            'the path to the help file, as we don't include the entire 
            'path in the metadata file

            HelpFile = "arc_hydro_toolbox.chm"

        End Get
    End Property

    ''' <summary>
    ''' Always True. The Spatial Analyst license is checked at the start of Execute instead.
    ''' </summary>
    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed

        'In this function, you will want to check out any licensing related to your function
        'and return true if you are able to successfully license the function or 
        'false if you are not able to

        Return True

    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            'Return the metadata file name for this object
            ' This metadata file is used as the base for all information
            '  reported to the application if it is not overridden
            '  in any of the methods of this object
            MetadataFile = m_metaDataFile

        End Get
    End Property

    ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            'Retrieve input parameter value, output location, and output feature class name
            'Note the sequence with which parameters are added to the IArray object: they
            'should be added in the same order as they appear on the tool dialog
            ' Set up the return IArray
            Dim pArray As IArray

            Dim configName As String = "ArcHydroTools.xml"

            Try

                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                'set up the project workspace
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, configName)

                ' On the first call m_configNodeName is still Nothing when passed to
                ' GetProgMgrInMap. It is set only by LoadXml in this branch, and m_ahProjName is
                ' then left unchanged.
                If m_apProgMgr Is Nothing Then
                    'if progworkMgr is not initialized, then initialize it
                    m_apProgMgr = New ApProgworkMgr()

                    'Initialize the progworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Else
                    'get the ah project name
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

                End If

                'Define local variables
                Dim pParameter1 As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
                Dim pParameter2 As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
                Dim pApLayer As ApLayer
                Dim strMsg As String

                'Create and initialize return array
                pArray = New ESRI.ArcGIS.esriSystem.Array()

                'set up parameters
                pParameter1 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                pParameter2 = New ESRI.ArcGIS.Geoprocessing.GPParameter

                'Define the input drainage area feature class
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DrainageArea", strMsg)
                pParameter1 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_drainagearea_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pArray.Add(pParameter1)
                ' The dialog order follows the order of pArray.Add. Adding or moving a parameter
                ' means updating every index after it.
                m_drainageAreaIndex = 0

                'Define the input DEM grid
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "DEM", strMsg)
                pParameter1 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_dem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pArray.Add(pParameter1)
                m_demIndex = 1

                'Define the output grid
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TR55Zone", strMsg)
                ' Only the output parameter receives the message text returned by GetApLayer. The
                ' inputs pass an empty string.
                pParameter2 = ApConfigGP.GetGPParameterFromApLayer(strMsg, pApLayer, "out_TR55Zone_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                pArray.Add(pParameter2)
                m_TR55ZoneIndex = 2

                'Define the input overland flow distance
                Dim pParameterInputTau As IGPParameterEdit3
                ' The overland distance accepts either a double or a field. The matching domains
                ' are set below.
                Dim pCompDataTypeTau As IGPCompositeDataType = New GPCompositeDataType()
                Dim pDoubleDataType As IGPDataType = New GPDoubleType()
                Dim pFieldDataType As IGPDataType = New FieldType()
                pCompDataTypeTau.AddDataType(pDoubleDataType)
                pCompDataTypeTau.AddDataType(pFieldDataType)
                Dim pCompositeDomainVariable As IGPCompositeDomain = New GPCompositeDomain()
                Dim pGPNumericDomain As IGPNumericDomain = New GPNumericDomain()
                ' The numeric limit is inclusive, so 0 is accepted and negative distances are
                ' rejected.
                pGPNumericDomain.LowLimit = 0.0
                pGPNumericDomain.LowLimitInclusive = True
                Dim FieldDomain As IGPFieldDomain = New GPFieldDomain()
                ' Only these four numeric field types can be chosen as the distance field.
                FieldDomain.AddType(esriFieldType.esriFieldTypeDouble)
                FieldDomain.AddType(esriFieldType.esriFieldTypeInteger)
                FieldDomain.AddType(esriFieldType.esriFieldTypeSingle)
                FieldDomain.AddType(esriFieldType.esriFieldTypeSmallInteger)
                pCompositeDomainVariable.AddDomain(pGPNumericDomain)
                pCompositeDomainVariable.AddDomain(FieldDomain)
                pParameterInputTau = New GPParameterClass()
                pParameterInputTau.Category = "Overland Sheet Flow Parameters"
                pParameterInputTau.Name = "overland_flowdistance_meters"
                pParameterInputTau.DisplayName = "Overland Flow Distance in Meters [value or field]"
                pParameterInputTau.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pParameterInputTau.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterInputTau.DataType = pCompDataTypeTau
                Dim param As String
                param = m_apProgMgr.GetFunctionParam(m_configNodeName, Name, "OverlandFlowDistance")
                ' A missing or non-numeric config value falls back to 100. For example, "abc"
                ' gives a default of 100.0.
                param = CStr(IIf(IsNumeric(param), param, "100"))
                Dim pValueDefaultTau As IGPDouble = New GPDouble()
                pValueDefaultTau.Value = CDbl(param)
                pParameterInputTau.Value = pValueDefaultTau
                pParameterInputTau.Domain = pCompositeDomainVariable
                ' Ties the field choice to the drainage area input, so the fields offered come
                ' from that feature class.
                pParameterInputTau.AddDependency("in_drainagearea_features")

                Dim pUID As ESRI.ArcGIS.esriSystem.UID
                pUID = New ESRI.ArcGIS.esriSystem.UID
                pUID.Value = "{BEDF969C-20D2-4C41-96DA-32408CA72BF6}"
                pParameterInputTau.ControlCLSID = pUID

                pArray.Add(pParameterInputTau)
                m_overlandDistIndex = 3

                'Define the input HydroEdge feature class
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "HydroEdge", strMsg)
                pParameter1 = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_hydroedge_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParameter1.Category = "Channel Flow Parameters"
                pArray.Add(pParameter1)
                m_hydroEdgeIndex = 4

                'Define the input ChanBuffDist
                param = m_apProgMgr.GetFunctionParam(m_configNodeName, "GenerateTR55ZoneGrid", "ChannelBuffer")
                ' The lookup above uses the tool name as a literal, which must stay equal to Name.
                ' A non-numeric config value gives a default buffer of 1.
                param = CStr(IIf(IsNumeric(param), param, "1"))
                pParameter1 = ApConfigGP.GetGPParameterDouble(CDbl(param), 0, "channel_buffer_meters", "Channel Buffer Distance in Meters", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pParameter1.Category = "Channel Flow Parameters"
                pArray.Add(pParameter1)
                m_channelBufferIndex = 5

                'Send pArray to output
                ParameterInfo = pArray
            Catch ex As Exception
                ' Failures are only logged, so the property returns Nothing and the tool gets no
                ' parameter list.
                ApConfig.Write2Log(ex.ToString())
            Finally
                ' Forces a collection and waits for finalizers of objects created in this call
                ' before returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate

        'This is how you validate parameters not related to the environment settings.
        'The environmentManager always contains the current environment settings 
        'and can also be populated with environment settings that should be used
        'when opening datasets during the validation or execute functions.

        Try
            'Initialize the out parameter
            If m_parameters Is Nothing Then
                ' Filled lazily on the first validation. If ParameterInfo failed it is Nothing, so
                ' this is retried on the next call.
                m_parameters = ParameterInfo
            End If
            If updateValues = True Then
                'Update parameters if needed
                UpdateParameters(paramvalues, envMgr)
            End If

            'Internally Validate
            Dim pGpMessages As IGPMessages
            ' If anything above throws, the catch logs it and returns it as an error message.
            pGpMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'Update the messages as needed
            UpdateMessages(paramvalues, envMgr, pGpMessages)

            Validate = pGpMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try

    End Function


    Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        'This procedure tries to see if the hydroedge feature is included
        'if not, the channel buffer field will be disabled
        'in addition, the geodatabase where the out TR55 grid could be stored are also updated since these 
        'properties are not retained

        Try
            ' From here on, Validate passes these live values to InternalValidate as the parameter
            ' definitions.
            m_parameters = paramvalues

            'unpack the required screen for update
            Dim pValue As ESRI.ArcGIS.Geodatabase.IGPValue

            Dim pParameter1 As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pParameter2 As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim pGpValue1 As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim pGpValue2 As ESRI.ArcGIS.Geodatabase.IGPValue

            pParameter1 = paramvalues.Element(m_hydroEdgeIndex)
            pValue = m_gpUtilities.UnpackGPValue(pParameter1)

            Dim pParameter4 As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3
            pParameter4 = paramvalues.Element(m_channelBufferIndex)

            pGpValue1 = m_gpUtilities.UnpackGPValue(pParameter4)

            ' An empty HydroEdge value disables the channel buffer. Execute then uses a buffer of
            ' 0 whatever value the buffer holds.
            If pValue.GetAsText() = "" Then
                pParameter4.Enabled = False
            Else
                pParameter4.Enabled = True
            End If

            'update the  output workspace
            pParameter1 = paramvalues.Element(m_demIndex)
            pGpValue1 = m_gpUtilities.UnpackGPValue(pParameter1)
            ' Output properties are derived only once a DEM is given. PackGPValue is needed so the
            ' updated value reaches the output parameter itself, not just the unpacked copy.
            If (pGpValue1.IsEmpty() = False) Then
                pGpValue1 = m_gpUtilities.UnpackGPValue(pParameter1)
                pParameter2 = paramvalues.Element(m_TR55ZoneIndex)
                pGpValue2 = m_gpUtilities.UnpackGPValue(pParameter2)

                ApConfigGP.UpdateOutputProperties(pEnvMgr, pGpValue1, pGpValue2)
                m_gpUtilities.PackGPValue(pGpValue2, pParameter2)

            End If

        Catch ex1 As Exception
            ApConfig.Write2Log(ex1.ToString())
        End Try

    End Sub

    Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        'This is where you can check the values the user has entered (available in the 
        '  paramvalues array)
        'Performing any checks unrelated to the value of the environment is performed here
        'items that are checked in this function should generate warnings during
        'validation and errors during execution

        Try

            Messages.IsError()

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Runs the tool. Every failure is reported through message as error 2, and the sub exits
    ''' without throwing.
    ''' </summary>
    Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                                        ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute


        'Environments
        '   as in the Validate procedure, environment settings are stored in the 
        '   environmentManager These settings are used during the execution and 
        '   are set by the user through the application. You should create these 
        '   settings in your tool regardless of your tools licensing constraints
        '
        '   when opening datasets obtaining descriptive information on datasets
        '   you should always open them in the context of the environments defined
        '   in the environmentManager
        '
        '   Appropriately update the status tracker with relevant information at regular
        '   intervals as defined in the HCI guide. If you do not do this the application
        '   will appear to hang, and will not inform the user of your progress
        '
        '   The basic tasks for execute
        '       1) update the tracker (position reset only)
        '       2) check for cancel
        '       3) do useful work
        '       4) create your outputs
        '       5) gracefully handle any exceptions
        Dim errMsg As String

        Try

            'Check out necessary licenses
            ApHydro.RasterHelper.CheckSpatialAnalystLicense(errMsg)
            ' The license check reports failure only through errMsg. A non-empty text stops
            ' execution before any data is opened.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            'get progMgr pointer
            'obtain an instance of ApFramework
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                'if progworkMgr is not initialized, then initialize it
                m_apProgMgr = New ApProgworkMgr()
                'Initialize the progworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                'get the ah project name
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'set program debug level
            Dim bDebug As Boolean
            bDebug = ApConfigBasic.ProgDebugLevel

            'Retrieve parameters
            Dim parameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim gpValue As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim gpPolygonView As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim gpRainFactor As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim gpPolylineView As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim gpValue4 As ESRI.ArcGIS.Geodatabase.IGPValue
            Dim gpValue2 As ESRI.ArcGIS.Geodatabase.IGPValue

            'Retrieve the drainage area feature class value
            parameter = paramvalues.Element(m_drainageAreaIndex)
            gpPolygonView = m_gpUtilities.UnpackGPValue(parameter)

            'Retrieve the DEM grid value
            parameter = paramvalues.Element(m_demIndex)
            gpValue = m_gpUtilities.UnpackGPValue(parameter)

            'Retrieve the input overland flow distance
            parameter = paramvalues.Element(m_overlandDistIndex)
            gpRainFactor = m_gpUtilities.UnpackGPValue(parameter)

            'Retrieve the input HydroEdge feature class value
            parameter = paramvalues.Element(m_hydroEdgeIndex)
            gpPolylineView = m_gpUtilities.UnpackGPValue(parameter)

            'Retrieve the channel buffer value
            parameter = paramvalues.Element(m_channelBufferIndex)
            gpValue4 = m_gpUtilities.UnpackGPValue(parameter)

            'Retrieve the output TR55 zone grid
            Dim pOutparameter As ESRI.ArcGIS.Geoprocessing.IGPParameter
            pOutparameter = paramvalues.Element(m_TR55ZoneIndex)
            gpValue2 = m_gpUtilities.UnpackGPValue(pOutparameter)

            'get theme and appLayer objects
            Dim apLy As ApLayer
            ' Keys are layer tag names. Hashtable.Add throws on a duplicate key, so each tag may
            ' be added only once.
            Dim paramList As New Hashtable
            Dim apLyrs As New ApLayers
            Dim apLyrsSub As ApLayers

            'put all apLayers into paramList
            'drainage area boundary
            apLy = apLyrs.Create("DrainageArea", True)
            apLyrs.Add(apLy, apLy.TagName)
            paramList.Add(apLy.TagName, gpPolygonView)

            'Input DEM grid
            apLy = apLyrs.Create("DEM", True)
            apLyrs.Add(apLy, apLy.TagName)
            paramList.Add(apLy.TagName, gpValue)

            'Hydroedge
            Dim apFldSub As ApFields
            Dim lpApFld As ApField
            apLy = apLyrs.Create("HydroEdge", True)
            apFldSub = apLy.Fields
            ' The field is optional, so HydroEdge layers without it are still accepted.
            lpApFld = apFldSub.Create("HYDROEDGE_HYDRAULIC_TYPE_DESC", ApField.ApFieldMustExist.sdeFldOptional)
            apFldSub.Add(lpApFld, lpApFld.TagName)
            apLyrs.Add(apLy, apLy.TagName)
            paramList.Add(apLy.TagName, gpPolylineView)

            'OutTR55Zone
            apLy = apLyrs.Create("TR55Zone", False)
            apLyrs.Add(apLy, apLy.TagName)
            paramList.Add(apLy.TagName, gpValue2)

            apLyrsSub = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, _
                                                                  m_ahProjName, apLyrs, paramList, errMsg)

            ' Layer resolution failures stop the run before the grid is generated.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If

            Dim ChanBuff As Double
            ' "parameter" here is still the channel buffer element fetched last in the retrieval
            ' block. Its Enabled flag is the one UpdateParameters set from the HydroEdge value.
            ' Reordering that block would make this test read a different parameter.
            If parameter.Enabled = True Then
                If gpValue4.IsEmpty() = True Then
                    ChanBuff = 0.0
                Else
                    ' Parsed with CDbl, so text such as "25" gives 25.0. Non-numeric text throws
                    ' and ends up in the catch below as an error. A disabled or empty buffer
                    ' always becomes 0.
                    ChanBuff = CDbl(gpValue4.GetAsText())
                End If
            Else
                ChanBuff = 0.0
            End If

            ' The overland distance is passed as text, so either a number or a field name from the
            ' drainage areas can go through the same argument.
            ApHydro.ArcHydroOp.GenerateTR55ZoneGrid(apLyrsSub, "Drainage Area Boundary", ApConfigBasic.ProgDebugLevel, _
                                                     trackcancel, message, gpRainFactor.GetAsText(), errMsg, ChanBuff)
            ' errMsg is empty when the generation call starts, since every earlier non-empty value
            ' exits the sub.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Exit Sub
            End If
            'Determine if the output should be added to the map and add output to the map
            If m_gpUtilities.CanAddToMap() AndAlso m_geoProcessor.AddOutputsToMap AndAlso Not (gpValue2.IsEmpty = True) Then
                apLy = apLyrsSub.GetApLayerByTagName("TR55Zone")

                ' Repacks the output as a raster layer built from the resolved layer's data path,
                ' so the map and the parameter point at the generated grid.
                gpValue2 = m_gpUtilities.CreateParameterValue(apLy.FullDataPathFC, _
                           New GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(gpValue2, pOutparameter)
                m_gpUtilities.AddToMap(gpValue2, apLy.Name)
                ApConfigGP.SetRenderer(m_apProgMgr, apLy)
                pOutparameter.Value.SetAsText(apLy.FullDataPathFC)
            End If

        Catch ex2 As Exception
            'Error Handling
            ApConfig.Write2Log(ex2.ToString())
            ' Besides the log, the full exception text goes to the tool messages as an error.
            message.AddError(2, ex2.ToString)

        End Try

    End Sub

    'Private methods to support the interface

#Region "Explicitly Defined"
    ''' <summary>
    ''' Explicit interface wrappers. Each forwards to the matching public member, which declares no
    ''' Implements of its own.
    ''' </summary>
    Private Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        GetRenderer1 = Nothing
    End Function
    Private ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray
        Get
            ParameterInfo1 = ParameterInfo
        End Get
    End Property
    Private ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            DialogCLSID1 = DialogCLSID
        End Get
    End Property
    Private ReadOnly Property DisplayName1() As String
        Get
            DisplayName1 = DisplayName
        End Get
    End Property
    Private Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub
    Private ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            FullName1 = FullName
        End Get
    End Property
    Private ReadOnly Property HelpContext1() As Integer
        Get
            HelpContext1 = HelpContext
        End Get
    End Property
    Private ReadOnly Property HelpFile1() As String
        Get
            HelpFile1 = HelpFile
        End Get
    End Property
    Private Function IsLicensed1() As Boolean
        IsLicensed1 = IsLicensed()
    End Function
    Private ReadOnly Property MetadataFile1() As String
        Get
            MetadataFile1 = MetadataFile
        End Get
    End Property
    Private ReadOnly Property Name1() As String
        Get
            Name1 = Name
        End Get
    End Property
    Private Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Validate1 = Validate(paramvalues, updateValues, envMgr)
    End Function
#End Region

End Class
#End Region
