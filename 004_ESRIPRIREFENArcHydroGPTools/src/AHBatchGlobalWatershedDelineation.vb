' Runs an Arc Hydro batch global watershed delineation as an ArcGIS geoprocessing tool: each point
' of a batch point feature class is delineated against computational-unit junction, edge and
' polygon layers into a global watershed polygon class and a global watershed point class.
' ParameterInfo builds the eight parameters from the Arc Hydro configuration and records each
' parameter's position in the index fields. Validate, UpdateParameters and Execute read values by
' those indexes and use the GP utilities object that ParameterInfo creates, so ParameterInfo has
' to run first. Execute resolves the Arc Hydro program manager again and wraps every supplied
' value in a tagged ApLayer. It passes the resulting layer set to
' ArcHydroOp.DelineateGlobalWatershedBatch, then writes the output paths back into the output
' parameters and can add them to the map.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Imports System.Xml
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
#End Region

''' <summary>
''' The Guid and ProgId register the class as a COM geoprocessing function, and
''' ClassInterfaceType.None means COM clients reach it only through the interfaces it implements.
''' </summary>
<Guid("f0d9a7cc-e9cd-4a5a-9c15-d7d14620a0ab")> _
<ClassInterface(ClassInterfaceType.None)> _
<ProgId("ArcHydroGPTools.AHBatchGlobalWatershedDelineation")> _
Public Class AHBatchGlobalWatershedDelineation
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2
#Region "Class Constructor"
    ''' <summary>
    ''' Has no work of its own to do; all state comes from field initializers, so the GeoProcessor
    ''' instance already exists when construction finishes.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Class private members"
    ''' <summary>
    ''' Read only in Execute, and there only to check whether geoprocessing outputs should be added
    ''' to the map.
    ''' </summary>
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()
    ''' <summary>
    ''' Created lazily by ParameterInfo; Validate, UpdateParameters and Execute all dereference it,
    ''' so they depend on ParameterInfo having run at least once.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Starts as the definitions built by ParameterInfo and is replaced by the latest parameter
    ''' values each time UpdateParameters runs; Validate and Execute hand it to InternalValidate as
    ''' the parameter definitions.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Returned by MetadataFile as a bare file name, with no folder.
    ''' </summary>
    Private m_metaDataFile As String = "BatchGlobalWatershedDelineation_archydro.xml"
    Private m_helpContextID As Long = 60100001
    ''' <summary>
    ''' Full path of ArcHydroTools.xml, set only when no program manager could be found in the
    ''' current map and the configuration has to be loaded from the application folder.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when a program manager is found in the map: it is the map element name that the
    ''' ApConfigGP lookups use to find layers for that map.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Re-resolved on every ParameterInfo and Execute call, so it always follows the map that is
    ''' current at that moment.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Nothing on the first GetProgMgrInMap call; filled from LoadXml when the configuration is
    ''' loaded from file, and reused by every later configuration lookup.
    ''' </summary>
    Private m_configNodeName As String

#End Region

#Region "Handy Indexes"
    ''' <summary>
    ''' Each index is assigned in ParameterInfo and must equal the position at which its parameter
    ''' was added; until then every index is 0.
    ''' </summary>
    Private m_batchPointIndex As Integer
    Private m_CUJunctionIndex As Integer
    Private m_CUEdgeIndex As Integer
    Private m_CUPolygonIndex As Integer
    Private m_DataPathIndex As Integer
    Private m_watershedIndex As Integer
    Private m_watershedPointIndex As Integer
    Private m_clearfeaturesIndex As Integer
#End Region

    ''' <summary>
    ''' Caption shown in the tool dialog; Name is the identifier that the factory lookup uses.
    ''' </summary>
    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Batch Global Watershed Delineation"
        End Get
    End Property

    ''' <summary>
    ''' Must stay identical to the string that FullName passes to the function factory, or the tool
    ''' name cannot be resolved.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "BatchGlobalWatershedDelineation"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            'add the corresponding tool name
            Dim pFac As IGPFunctionFactory = New AHGPFunctionFactory
            ' Asks the tool's own function factory for the registered name object of this tool and
            ' casts it to IName.
            Return CType(pFac.GetFunctionName("BatchGlobalWatershedDelineation"), IName)
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves output rendering to the geoprocessing framework's default.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' The field is a Long and the interface wants an Integer, so the value is narrowed with CInt.
    ''' </summary>
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    ''' <summary>
    ''' Reports the tool as always licensed; the Spatial Analyst license is checked only when
    ''' Execute starts.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Nothing tells the framework to use its standard generated dialog.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'specify the UID of the custom dialog to be used instead of the standard tool dialog
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Builds the eight parameters in a fixed order (batch points, junctions, edges, polygons, data
    ''' path, clear flag, watershed output, watershed point output). Defaults come from the Arc
    ''' Hydro configuration of the current map, or from ArcHydroTools.xml when no map configuration
    ''' exists. If anything throws, the error is logged and the property returns Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' Created only once; the same utilities instance is reused by validation and
                ' execution.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass()
                End If

                Dim vAhTool As String = "ArcHydroTools.xml"
                'Set up ArcHydro application environment
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, vAhTool)

                ' No Arc Hydro manager is attached to the map, so a new one loads
                ' ArcHydroTools.xml from the application folder, and the node name returned by
                ' LoadXml becomes the configuration key.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr 'this is the framework library
                    m_ahdName = String.Concat(ApConfig.AppPath(), vAhTool)  ' sAppPath = My.Application.Info.DirectoryPath + "\" where ArcHydroTools.xml located
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' A manager already exists in the map, so its map element name is kept for the
                    ' per-map layer lookups below.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If


                ' The order of Add calls below fixes each parameter's index, and every index field
                ' must be updated along with any reordering.
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.ArrayClass()
                Dim batchPointParameter As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                Dim newParameter As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass()
                Dim locStr As String 'No meaning, just a place holder
                Dim tmpApLayer As ApLayer

                'in_batch_point
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "BatchPoint", locStr, True, ApLayer.ApLayerType.ExistingLayer, esriGeometryType.esriGeometryPoint)
                ' The batch point parameter uses the default direction and type of
                ' GetGPParameterFromApLayer, whereas the junction and edge parameters are
                ' explicitly optional inputs.
                batchPointParameter = ApConfigGP.GetGPParameterFromApLayer("", tmpApLayer, "in_batchpoint_features")
                [paramArray].Add(batchPointParameter)
                m_batchPointIndex = 0

                'CUJunction
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CUJunction", locStr, True, ApLayer.ApLayerType.ExistingLayer, esriGeometryType.esriGeometryPoint)
                ' Junctions and edges are optional; Execute adds them to the layer set only when
                ' their text is non-empty.
                newParameter = ApConfigGP.GetGPParameterFromApLayer("", tmpApLayer, "in_cujunction_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(newParameter)
                m_CUJunctionIndex = 1

                'CUEdge
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CUEdge", locStr, True, ApLayer.ApLayerType.ExistingLayer, esriGeometryType.esriGeometryPoint)
                newParameter = ApConfigGP.GetGPParameterFromApLayer("", tmpApLayer, "in_cuedge_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(newParameter)
                m_CUEdgeIndex = 2

                'CUPolygon
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "CUPolygon", locStr, True, ApLayer.ApLayerType.ExistingLayer, esriGeometryType.esriGeometryPoint)
                newParameter = ApConfigGP.GetGPParameterFromApLayer("", tmpApLayer, "in_cupolygon_features")
                [paramArray].Add(newParameter)
                m_CUPolygonIndex = 3

                'global DataPath
                newParameter = ApConfigGP.GetGPParameterFolder(m_apProgMgr.GetFunctionParam(m_configNodeName, "GlobalPointDelineation", "DataPath", "", ""), "datapath", "Global Datapath")
                [paramArray].Add(newParameter)
                m_DataPathIndex = 4

                'clear_features becaues box was not checked, this option was one step after ModelBuilder call due to defect
                Dim clearFeaturesDomain As IGPCodedValueDomain = ApConfigGP.ReturnBooleanDomain("CLEARFEATURES_YES", "CLEARFEATURES_NO")
                newParameter = ApConfigGP.GetGPParameterBoolean(clearFeaturesDomain, False, "clear_features", "Clear Existing Features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(newParameter)
                m_clearfeaturesIndex = 5

                'global watershed
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershed", locStr, True, ApLayer.ApLayerType.ExistingLayer, esriGeometryType.esriGeometryPoint)
                ' Both output parameters take their default location from the locStr variable that
                ' the preceding GetApLayer call was given, rather than the empty string used for
                ' the inputs.
                newParameter = ApConfigGP.GetGPParameterFromApLayer(locStr, tmpApLayer, "out_globalwatershed_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                [paramArray].Add(newParameter)
                m_watershedIndex = 6

                'global watershed point
                tmpApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "GlobalWatershedPoint", locStr, True, ApLayer.ApLayerType.ExistingLayer, esriGeometryType.esriGeometryPoint)
                newParameter = ApConfigGP.GetGPParameterFromApLayer(locStr, tmpApLayer, "out_globalwatershedpoint_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                [paramArray].Add(newParameter)
                m_watershedPointIndex = 7


                ' The array is returned before the Finally block runs, so the garbage collection
                ' below happens on every call, whether or not it succeeded.
                Return [paramArray]
            Catch ex As Exception
                ' Errors are only logged, so a failed build makes the property return Nothing
                ' rather than raise an error.
                ApConfig.Write2Log(ex.ToString(), False, -1)
            Finally
                ' Forces a collection and waits for finalizers so that COM objects released during
                ' the build are freed before control goes back to ArcGIS.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Lets UpdateParameters adjust the values first (when updateValues is set), then runs the
    ''' framework's internal validation and passes the resulting messages to UpdateMessages. An
    ''' exception is logged and returned as a single error message, so the framework always gets a
    ''' messages object.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Loads the definitions from ParameterInfo only once; after any UpdateParameters call,
            ' m_parameters holds the latest values instead.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            ' Runs before InternalValidate so that validation sees the field lists and output
            ' properties that UpdateParameters applies.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            Dim validateMessages As IGPMessages
            validateMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, validateMessages)
            Return validateMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1)
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            ' The severity argument 2 is the same one used for every error message in this class.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' For each output parameter that has a value, pulls the fields of the configured Arc Hydro
    ''' layer with the same tag onto the parameter. When the CU polygon input also has a value, the
    ''' output properties are derived from the environment and that polygon value, and the result is
    ''' packed back. Exceptions are only logged, so validation continues without these updates.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            ' Replaces the stored definitions with the current values, and later Validate and
            ' Execute calls pass these to InternalValidate.
            m_parameters = paramvalues

            Dim param, watershedParam, watershedPointParam As IGPParameter
            Dim paramvalue As IGPValue = Nothing
            Dim watershedGPValue, watershedPointGPValue As IGPValue
            'a dataset handle
            Dim ahlayers As New ApLayers
            Dim tehApField As ApField

            ' The CU polygon value is unpacked once and serves as the reference dataset for both
            ' outputs below.
            param = paramvalues.Element(m_CUPolygonIndex)
            paramvalue = m_gpUtilities.UnpackGPValue(param)

            'global watershed
            Dim tApLayer As ApLayer = ahlayers.Create("GlobalWatershed", False)
            With tApLayer.Fields
                tehApField = .Create("HYDROID", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("DRAINID", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("NAME", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("GLOBALWSHD", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("RELATEDOIDS", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
            End With
            ahlayers.Add(tApLayer, tApLayer.TagName)

            'global watershed point
            tApLayer = ahlayers.Create("GlobalWatershedPoint", False)
            With tApLayer.Fields
                tehApField = .Create("HYDROID", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("DRAINID", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("NAME", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
            End With
            ahlayers.Add(tApLayer, tApLayer.TagName)


            watershedParam = paramvalues.Element(m_watershedIndex)
            'determine if the watershed parameters are empty
            watershedGPValue = m_gpUtilities.UnpackGPValue(watershedParam)
            ' An empty output (the user has not set a path yet) is left untouched.
            If watershedGPValue.IsEmpty() = False Then
                tApLayer = ahlayers.GetApLayerByTagName("GlobalWatershed")
                Dim locstr As String = ""
                ' A fresh empty locstr is passed for each output, so a message left by one lookup
                ' does not carry over to the next.
                Dim watershedApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, tApLayer.TagName, locstr, True, ApLayer.ApLayerType.ExistingLayer, esriGeometryType.esriGeometryPoint)
                ApConfigGP.UpdateGPParameterWithFields(watershedParam, watershedApLayer)
                ' Without a CU polygon value there is nothing to derive output properties from, so
                ' the output keeps its fields but is not repacked.
                If paramvalue.IsEmpty() = False Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, paramvalue, watershedGPValue) 'Update the  output environment 1/19/2016
                    m_gpUtilities.PackGPValue(watershedGPValue, watershedParam)
                End If
            End If

            watershedPointParam = paramvalues.Element(m_watershedPointIndex)
            'determine if the point parameters are empty
            watershedPointGPValue = m_gpUtilities.UnpackGPValue(watershedPointParam)
            If watershedPointGPValue.IsEmpty() = False Then
                tApLayer = ahlayers.GetApLayerByTagName("GlobalWatershedPoint")
                Dim locstr As String = ""
                Dim watershedPointApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, tApLayer.TagName, locstr, True, ApLayer.ApLayerType.ExistingLayer, esriGeometryType.esriGeometryPoint)
                ApConfigGP.UpdateGPParameterWithFields(watershedPointParam, watershedPointApLayer)
                If paramvalue.IsEmpty() = False Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, paramvalue, watershedPointGPValue) 'Update the  output environment
                    m_gpUtilities.PackGPValue(watershedPointGPValue, watershedPointParam)
                End If
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Adds no messages of its own; it returns early if validation already holds an error and
    ''' otherwise leaves the messages unchanged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            If (Messages.IsError) Then Return
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Steps, in order: check the license; resolve the Arc Hydro manager; unpack the parameters by
    ''' index; build a tagged ApLayer for each supplied dataset; resolve the layer set against the
    ''' CU polygon's spatial reference; run the batch delineation; then publish the outputs. Each
    ''' failure adds an error and returns early, and the spatial reference is released in Finally
    ''' whichever way the method exits.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Dim spRef As ISpatialReference = Nothing
        Try
            Dim errMessage As String
            ' A non-empty errMessage means Spatial Analyst is not available, and the tool stops
            ' before touching any data.
            RasterHelper.CheckSpatialAnalystLicense(errMessage)
            If Not errMessage = "" Then
                message.AddError(2, errMessage)
                Return
            End If

            Dim validateMessages As IGPMessages
            ' Validates against m_parameters without updating values, so it depends on
            ' ParameterInfo or UpdateParameters having filled that field first.
            validateMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim Severity As Integer = validateMessages.MaxSeverity

            'Setup the global AH parameters
            Dim vAhTool As String = "ArcHydroTools.xml"
            'Set up Arc Hydro application environment
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, vAhTool)

            ' The same lookup as in ParameterInfo, repeated here so execution uses the map
            ' configuration current at run time.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr 'this is the framework library
                m_ahdName = String.Concat(ApConfig.AppPath(), vAhTool)  ' sAppPath = My.Application.Info.DirectoryPath + "\" where ArcHydroTools.xml located
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If



            'Set up database names, point, line, polygon layers using the defaults set up in the configuration files.
            Dim debugLevel As Integer = ApConfigBasic.ProgDebugLevel

#Region "Assign variables to parameter values"
            Dim tempPoint, tempCUJunction, tempCUEdge, tempCUPolygon As IGPParameter
            Dim pointGPValue, junctionGPValue, edgeGPValue, polygonGPValue As IGPValue

            tempPoint = paramvalues.Element(m_batchPointIndex)
            pointGPValue = m_gpUtilities.UnpackGPValue(tempPoint)
            tempCUJunction = paramvalues.Element(m_CUJunctionIndex)
            junctionGPValue = m_gpUtilities.UnpackGPValue(tempCUJunction)
            tempCUEdge = paramvalues.Element(m_CUEdgeIndex)
            edgeGPValue = m_gpUtilities.UnpackGPValue(tempCUEdge)
            tempCUPolygon = paramvalues.Element(m_CUPolygonIndex)
            polygonGPValue = m_gpUtilities.UnpackGPValue(tempCUPolygon)

            Dim tempDataPath As IGPParameter
            Dim dataPathGPValue As IGPValue
            tempDataPath = paramvalues.Element(m_DataPathIndex)
            dataPathGPValue = m_gpUtilities.UnpackGPValue(tempDataPath)
            ' A non-empty folder is written into the configuration entry for
            ' GlobalPointDelineation DataPath; an empty one leaves the configured value as it is.
            If dataPathGPValue.GetAsText() <> "" Then
                m_apProgMgr.SetFunctionParam(m_apProgMgr.ConfigNodeName, "GlobalPointDelineation", "DataPath", dataPathGPValue.GetAsText(), "")
            End If

            Dim tempClearFeatures As IGPParameter
            Dim clearFeaturesGPValue As IGPValue
            Dim clearFeatures As Boolean
            tempClearFeatures = paramvalues.Element(m_clearfeaturesIndex)
            clearFeaturesGPValue = m_gpUtilities.UnpackGPValue(tempClearFeatures)
            ' Empty gives False, the text "true" gives True, and any other text such as "false"
            ' gives False.
            If clearFeaturesGPValue.IsEmpty() Then
                clearFeatures = False
            ElseIf clearFeaturesGPValue.GetAsText() = "true" Then
                clearFeatures = True
            Else : clearFeatures = False
            End If

            Dim tempWatershed As IGPParameter
            Dim watershedGPValue As IGPValue
            tempWatershed = paramvalues.Element(m_watershedIndex)
            watershedGPValue = m_gpUtilities.UnpackGPValue(tempWatershed)

            Dim tempWatershedPoint As IGPParameter
            Dim watershedPointGPValue As IGPValue
            tempWatershedPoint = paramvalues.Element(m_watershedPointIndex)
            watershedPointGPValue = m_gpUtilities.UnpackGPValue(tempWatershedPoint)
#End Region

            'Make the New Layers
            Dim newLayers As New ApLayers
            Dim tApLayer As ApLayer
            Dim tehApField As ApField
            ' Maps each layer tag to its GP value; GetApLayersByGPValueCollection pairs these
            ' values with the layer definitions in newLayers by tag.
            Dim newGPList As New Hashtable


            'A ApPoint Layer
            tApLayer = newLayers.Create("BatchPoint", True)
            With tApLayer.Fields
                tehApField = .Create("NAME", ApField.ApFieldMustExist.MustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.MustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("SNAPON", ApField.ApFieldMustExist.MustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("BATCHDONE", ApField.ApFieldMustExist.MustExist)
                .Add(tehApField, tehApField.TagName)
            End With
            newLayers.Add(tApLayer, tApLayer.TagName)
            newGPList.Add(tApLayer.TagName, pointGPValue)

            'A Junction layer
            If junctionGPValue.GetAsText <> "" Then
                tApLayer = newLayers.Create("CUJunction", True)
                newLayers.Add(tApLayer, tApLayer.TagName)
                newGPList.Add(tApLayer.TagName, junctionGPValue)
            End If

            'An Edge layer
            If edgeGPValue.GetAsText <> "" Then
                tApLayer = newLayers.Create("CUEdge", True)
                newLayers.Add(tApLayer, tApLayer.TagName)
                newGPList.Add(tApLayer.TagName, edgeGPValue)
            End If

            'A Polygon layer 'add new tagname "CUPolygon" for catchmentPolyFC
            tApLayer = newLayers.Create("CUPolygon", True)
            With tApLayer.Fields
                tehApField = .Create("NAME", ApField.ApFieldMustExist.MustExist)   'added Name field required by Core Computational Unit
                .Add(tehApField, tehApField.TagName)
            End With
            newLayers.Add(tApLayer, tApLayer.TagName)
            newGPList.Add(tApLayer.TagName, polygonGPValue)
            'Global watershed fields
            tApLayer = newLayers.Create("GlobalWatershed", False, ApLayer.ApLayerType.Polygon_Layer, ApLayer.ApLayerCreation.Overwrite)
            With tApLayer.Fields
                tehApField = .Create("HYDROID", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("DRAINID", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("NAME", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("GLOBALWSHD", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("RELATEDOIDS", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
            End With
            newLayers.Add(tApLayer, tApLayer.TagName)
            newGPList.Add(tApLayer.TagName, watershedGPValue)

            'A Point layer
            'Fields HydroID and DrainID
            tApLayer = newLayers.Create("GlobalWatershedPoint", False, ApLayer.ApLayerType.Point_Layer, ApLayer.ApLayerCreation.Overwrite)
            With tApLayer.Fields
                tehApField = .Create("HYDROID", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("DRAINID", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("NAME", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
                tehApField = .Create("DESCRIPTION", ApField.ApFieldMustExist.CanMustExist)
                .Add(tehApField, tehApField.TagName)
            End With
            newLayers.Add(tApLayer, tApLayer.TagName)
            newGPList.Add(tApLayer.TagName, watershedPointGPValue)


            'Get the layers to be processed
            Dim locStr As String = ""

            ' The cast requires the polygon value to be a dataset value; if it is not, the cast
            ' throws, and the Catch block logs the exception and reports it as an error.
            spRef = CType(polygonGPValue, IDEGeoDataset).SpatialReference
            Dim aflayers As ApLayers
            ' A non-empty locStr after this call is an error message that stops the tool before
            ' any delineation runs.
            aflayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, newLayers, newGPList, locStr, spRef)
            If Not locStr = "" Then
                message.AddError(2, locStr)
                Return
            End If

            'Process: Batch Global Watershed Delineation
            Dim msg As String = Nothing
            Dim debugLev As Integer = ApConfigBasic.ProgDebugLevel
            Dim numErrors As Integer = 0
            ' The same locStr variable receives the batch run's error text, and numErrors receives
            ' its error count.
            msg = ArcHydroOp.DelineateGlobalWatershedBatch(aflayers, m_configNodeName, clearFeatures, debugLev, trackcancel, message, locStr, Nothing, Nothing, numErrors)
            If Not msg = "" Then message.AddMessage(msg)
            ' Error text alone is not fatal: the tool stops only when numErrors is also above
            ' zero, and otherwise it continues to publish the outputs.
            If Not locStr = "" AndAlso numErrors > 0 Then
                message.AddError(2, locStr)
                Return
            End If

            'add output file to map
            If (m_gpUtilities.CanAddToMap()) Then
                'Watershed
                tApLayer = aflayers.GetApLayerByTagName("GlobalWatershed")
                ' Each output parameter gets a new feature layer value built from the actual
                ' feature class path that the run produced, replacing whatever path the user
                ' entered.
                watershedGPValue = m_gpUtilities.CreateParameterValue(tApLayer.FullDataPathFC, New GPFeatureLayerTypeClass(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(watershedGPValue, tempWatershed)
                ' Layers are added and symbolized only when the geoprocessor setting asks for
                ' outputs to be added to the map.
                If m_geoProcessor.AddOutputsToMap = True Then
                    m_gpUtilities.AddToMap(watershedGPValue, tApLayer.Name)
                    ApConfigGP.ApplySymbology(m_apProgMgr, tApLayer)
                End If
                ' The path is also written as text, so the parameter shows the resolved path even
                ' when the layer is not added to the map.
                tempWatershed.Value.SetAsText(tApLayer.FullDataPathFC)

                'Watershed point
                tApLayer = aflayers.GetApLayerByTagName("GlobalWatershedPoint")
                watershedPointGPValue = m_gpUtilities.CreateParameterValue(tApLayer.FullDataPathFC, New GPFeatureLayerTypeClass(), esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(watershedPointGPValue, tempWatershedPoint)
                If m_geoProcessor.AddOutputsToMap = True Then
                    m_gpUtilities.AddToMap(watershedPointGPValue, tApLayer.Name)
                    ApConfigGP.ApplySymbology(m_apProgMgr, tApLayer)
                End If
                tempWatershedPoint.Value.SetAsText(tApLayer.FullDataPathFC)
            End If

        Catch ex As Exception
            ' The full exception text is both logged and added as an error, so the geoprocessing
            ' result shows the stack trace.
            ApConfig.Write2Log(ex.ToString(), False, -1)
            message.AddError(2, ex.ToString())
        Finally
            ' Releases the COM reference to the spatial reference taken from the polygon dataset;
            ' spRef stays Nothing if the method returned before that point.
            If Not spRef Is Nothing Then Marshal.ReleaseComObject(spRef) : spRef = Nothing
        End Try
    End Sub

#Region "ESRI Generated GP Tool Code"
    ''' <summary>
    ''' Private wrappers in this region each just forward to the public IGPFunction2 member of the
    ''' same name.
    ''' </summary>
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Return ParameterInfo
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return DialogCLSID
        End Get
    End Property

    Private ReadOnly Property IGPFunction_DisplayName() As String
        Get
            Return DisplayName
        End Get
    End Property

    ''' <summary>
    ''' Forwards to Execute unchanged, so any change to Execute's behavior applies through this path
    ''' as well.
    ''' </summary>
    Private Sub IGPFunction_Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Private ReadOnly Property IGPFunction_FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return FullName
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpContext() As Integer
        Get
            Return HelpContext
        End Get
    End Property

    Private ReadOnly Property IGPFunction_HelpFile() As String
        Get
            Return HelpFile
        End Get
    End Property

    Private Function IGPFunction_IsLicensed() As Boolean
        Return IsLicensed()
    End Function

    Private ReadOnly Property IGPFunction_MetadataFile() As String
        Get
            Return MetadataFile
        End Get
    End Property

    Private ReadOnly Property IGPFunction_Name() As String
        Get
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' Forwards to Validate, including its lazy loading of ParameterInfo and its error handling.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function
#End Region

End Class
