' Exposes a geoprocessing tool that traces the longest flowpath in each subbasin and then
' attributes each line with elevations and slopes read from a raw DEM. ParameterInfo loads the
' project configuration and builds four parameters: raw DEM, flow direction grid, subbasins and
' output flowpaths. It records each parameter's position in index fields that Validate,
' UpdateParameters and Execute read later, so it must run on an instance before those members.
' Execute resolves the parameter values into a layer collection and passes it to
' ArcHydroOp.ComputeLongestFlowpath, then calls FlowPathParametersWk to fill the elevation and
' slope fields before publishing the output feature class. The second region repeats each
' interface member under a suffixed name that simply delegates to it.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

''' <summary>
''' Instances carry state between calls: the utilities object, the configuration manager and the
''' parameter indices set in ParameterInfo are read again by the validation and execution members.
''' </summary>
Public Class GPLongestFlowPath
    Implements IGPFunction2
    ''' <summary>
    ''' Used only in Execute, to ask whether outputs should be added to the map.
    ''' </summary>
    Private m_geoProcessor As GeoProcessor
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, UpdateParameters and Execute dereference it
    ''' without creating it.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter array passed to InternalValidate; it starts as the ParameterInfo result
    ''' and UpdateParameters overwrites it with the incoming values.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String

    ''' <summary>
    ''' Create a new instance of the class GPLongestFlowPath
    ''' </summary>
    Public Sub New()
        m_geoProcessor = New GeoProcessor
        ' Returned unchanged by MetadataFile.
        m_metaDataFile = "LongestFlowpath_geohms.xml"
    End Sub


    ''' <summary>
    ''' Stored as Long but narrowed with CInt in HelpContext; the value is below the Integer
    ''' maximum, so the conversion does not overflow.
    ''' </summary>
    Private m_helpContextID As Long = 60030018

#Region "IGPFunction2 implementation"
    ''' <summary>
    ''' Set only when no manager is found in the map, to the application path joined with the
    ''' configuration file name.
    ''' </summary>
    Private m_geohmsConfigFileName As String

    ''' <summary>
    ''' Empty when the configuration was loaded from file; otherwise it is the element name the
    ''' manager reports for the active map, and it is passed to every ApConfigGP layer lookup.
    ''' </summary>
    Private m_mapElementName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Starts as Nothing and is first sent to GetProgMgrInMap before any load assigns it; after a
    ''' load it holds the node name that LoadXml returns.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of each parameter within the array built by ParameterInfo; they stay at zero until
    ''' that property runs, so earlier calls would all read element zero.
    ''' </summary>
    Private m_subbasinIndex As Integer
    Private m_rawDEMIndex As Integer
    Private m_longestFpIndex As Integer
    Private m_flowDirGridIndex As Integer
    Private m_longestFlowPathIndex As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Same string that FullName asks the factory for.
            Return "LongestFlowpath"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get

            Return "Longest Flowpath"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim gpFuncFact As IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            ' Looks the tool up in GPFunctionFactoryGeoHMS by the same string that Name returns.
            Return gpFuncFact.GetFunctionName("LongestFlowpath")

        End Get
    End Property
    ''' <summary>
    ''' The renderer used to render the parameter.
    ''' </summary>
    ''' <param name="pParam">Parameter</param>
    ''' <returns>Implementations should return an instance of IGPRenderer.</returns>
    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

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

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        ' No license check is made; the tool reports itself available in every case.
        Return True
    End Function


    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property


    ''' <summary>
    ''' We won't supply any UI - it's all done thru the ParameterInfo
    ''' property below. This is the recommended approach.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Define the parameters of the Longest Flowpath GP tool. The order of the list
    ''' defines the parameter order; the last parameter is the output.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            ' Any exception is logged and the getter falls through to its end, returning Nothing
            ' instead of an array.
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                ' Reuses a configuration manager already attached to the current map when one
                ' exists; otherwise the configuration is loaded from the XML file in the
                ' application path.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")

                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                    m_mapElementName = ""
                Else
                    ' Resolves the map element name so that the layer lookups below pick the layer
                    ' configuration for the active map.
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'Create the input parameter array.
                Dim parameters As IArray = New ArrayClass()

                ' Both objects created here are replaced by the ones returned from
                ' GetGPParameterFromApLayer before use.
                Dim inputParameter As IGPParameterEdit3 = New GPParameterClass
                Dim outputParameter As IGPParameterEdit3 = New GPParameterClass
                Dim outputName As String = ""
                Dim apLayer As ApLayer

                ' Incremented after each Add, so each index field equals the position its
                ' parameter occupies in the array.
                Dim paramIndex As Integer = 0

                'Raw DEM
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "RawDEM", outputName, True)
                inputParameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_dem_raster")
                parameters.Add(inputParameter)
                m_rawDEMIndex = paramIndex
                paramIndex += 1

                'Flow Direction Grid
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "FlowDirGrid", outputName, True)
                inputParameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_flowdir_raster")
                parameters.Add(inputParameter)
                m_flowDirGridIndex = paramIndex
                paramIndex += 1

                'Subbasins
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "Subbasin", outputName, True)
                inputParameter = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_subbasin_features")
                parameters.Add(inputParameter)
                m_subbasinIndex = paramIndex
                paramIndex += 1

                'Longest Flowpath
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "LongestFlowPath", outputName, True)
                ' Only this parameter is created with output direction, and it is added after the
                ' three inputs.
                outputParameter = ApConfigGP.GetGPParameterFromApLayer(outputName, apLayer, "out_longestflowpath_features", esriGPParameterDirection.esriGPParameterDirectionOutput)
                Dim defValue As String
                ' Reads ActiveProjectID from the GenerateProject settings; a numeric value is
                ' appended to the layer alias to form a per-project default output name.
                defValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "GenerateProject", "ActiveProjectID")
                If IsNumeric(defValue) Then
                    ' The EndsWith test keeps the id from being appended twice. For example, with
                    ' an alias such as LongestFlowPath and id 3, the default becomes outputName
                    ' followed by \LongestFlowPath3; an alias already ending in 3 leaves the
                    ' helper's default untouched.
                    If Not apLayer.AliasName.EndsWith(defValue) Then outputParameter.Value = m_gpUtilities.CreateParameterValue(outputName & "\" & apLayer.AliasName & defValue, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                End If
                parameters.Add(outputParameter)
                m_longestFlowPathIndex = paramIndex
                paramIndex += 1

                Return parameters
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs on success and on failure alike, forcing a collection and waiting for
                ' finalizers of objects created during the lookups.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Uses the GPUtilities.InternalValidate method to validate the input parameters
    ''' against the type and value restrictions defined above in the ParameterInfo property.
    ''' An array of messages is returned.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' ParameterInfo is called only on first use; it also creates m_gpUtilities, which the
            ' InternalValidate call below needs.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            ' UpdateParameters runs before validation so that InternalValidate sees the merged
            ' field list and output properties; it also replaces m_parameters with paramvalues.
            If updateValues Then UpdateParameters(paramvalues, envMgr)
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            ' Receives the messages that InternalValidate produced.
            UpdateMessages(paramvalues, envMgr, messages)

            ' On an exception the Catch logs it and returns it as an error message.
            Return messages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            ' Errors use code 2, as does every error added in this class.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try


    End Function

    ''' <summary>
    ''' Rebuilds on every call the expected schema of the output flowpath layer, ten required
    ''' fields, and merges it into the output parameter. When a subbasin dataset is chosen, it also
    ''' copies output properties derived from that dataset. Failures are only logged.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Try
            Dim apLayer As ApLayer
            m_parameters = paramvalues
            Dim apLayers As New ApLayers
            Dim fcLayer As ApLayer
            fcLayer = apLayers.Create("LongestFlowPath", False)
            Dim apFields As ApFields = fcLayer.Fields
            Dim apField As ApField
            ' This list and the one in Execute name the same ten tags in a different order; a
            ' field added to one must also be added to the other so that validation and execution
            ' agree.
            apField = apFields.Create("HYDROID", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("LONGESTFL", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("SLP", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("ELEVUP", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("ELEVDS", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("ELEV10", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("ELEV85", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("SLP1085", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("DRAINID", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("LENGTHDOWN", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)

            apLayers.Add(fcLayer, fcLayer.TagName)

            ' The index comes from ParameterInfo; an empty output value skips every update below.
            Dim param As IGPParameter = CType(paramvalues.Element(m_longestFlowPathIndex), IGPParameter)
            Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(param)
            If Not (gpValue.IsEmpty) Then
                Dim outputName As String = ""
                ' Looks up the configured layer for the LongestFlowPath tag so that
                ' UpdateGPParameterWithFields can combine its settings with the required fields
                ' declared above.
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, fcLayer.TagName, outputName, True)
                ApConfigGP.UpdateGPParameterWithFields(param, fcLayer, apLayer)
                Dim subBasinParam As IGPParameter
                subBasinParam = CType(paramvalues.Element(m_subbasinIndex), IGPParameter)
                Dim subBasinValue As IGPValue
                subBasinValue = m_gpUtilities.UnpackGPValue(subBasinParam)
                ' Output properties are derived from the subbasin input and the environment
                ' settings; only in this branch is the changed value packed back into the output
                ' parameter.
                If Not (subBasinValue.IsEmpty) Then
                    ApConfigGP.UpdateOutputProperties(pEnvMgr, subBasinValue, gpValue)
                    m_gpUtilities.PackGPValue(gpValue, param)
                End If
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' A message set already flagged as an error ends the method early; no further messages
            ' are added in any case.
            If (CType(Messages, IGPMessage).IsError) Then
                Return
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole tool: it resolves the inputs, creates the flowpath lines, fills their
    ''' attributes and publishes the output. Each failure reported through exMessage becomes an
    ''' error with code 2 and stops the run before the later steps.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Try
            ' Repeats the configuration lookup from ParameterInfo so that the layer lookups match
            ' the map that is active at run time.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)
                m_mapElementName = ""
            Else
                m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim debug As Integer = ApConfigBasic.ProgDebugLevel

            ' Both collections are keyed by the same tag names, which lets
            ' GetApLayersByGPValueCollection pair each layer description with its parameter value.
            Dim gpValHash As New Hashtable 'represents hash table containing the name of the layer and the input parameter value (gp value)
            Dim apLayers2 As New ApLayers 'represents the list of the layers for which we have info available from the input parameters
            'raw DEM
            Dim gpParameter As IGPParameter = CType(paramvalues.Element(m_rawDEMIndex), IGPParameter)
            Dim gpValue As IGPValue
            gpValue = m_gpUtilities.UnpackGPValue(gpParameter)
            Dim apLayer As ApLayer
            apLayer = apLayers2.Create("RawDEM", True)
            apLayers2.Add(apLayer, apLayer.TagName)
            gpValHash.Add(apLayer.TagName, gpValue)

            'flowdir grid
            gpParameter = CType(paramvalues.Element(m_flowDirGridIndex), IGPParameter)
            gpValue = m_gpUtilities.UnpackGPValue(gpParameter)
            apLayer = apLayers2.Create("FlowDirGrid", True)
            apLayers2.Add(apLayer, apLayer.TagName)
            gpValHash.Add(apLayer.TagName, gpValue)

            'subbasin
            gpParameter = CType(paramvalues.Element(m_subbasinIndex), IGPParameter)
            gpValue = m_gpUtilities.UnpackGPValue(gpParameter)
            ' The subbasin value is cast to a dataset to read its spatial reference, which is
            ' handed to the layer resolution below; a value that does not support IDEGeoDataset
            ' throws and ends in the Catch.
            Dim pDataset As IDEGeoDataset = CType(gpValue, IDEGeoDataset)
            Dim sr As ISpatialReference = pDataset.SpatialReference
            Dim apFields As ApFields
            Dim apField As ApField
            apLayer = apLayers2.Create("Subbasin", True)
            apFields = apLayer.Fields
            ' Only HYDROID is declared for the subbasins; this field list is also shared with the
            ' DrainageArea entry built later.
            apField = apFields.Create("HYDROID", 1)
            apFields.Add(apField, apField.TagName)
            apLayers2.Add(apLayer, apLayer.TagName)
            gpValHash.Add(apLayer.TagName, gpValue)

            'longest flowpath
            gpParameter = CType(paramvalues.Element(m_longestFlowPathIndex), IGPParameter)
            gpValue = m_gpUtilities.UnpackGPValue(gpParameter)
            apLayer = apLayers2.Create("LongestFlowPath", False)
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("LONGESTFL", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("SLP", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("ELEVUP", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("ELEVDS", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("DRAINID", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("LENGTHDOWN", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("ELEV10", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("ELEV85", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)

            apField = apFields.Create("SLP1085", ApField.ApFieldMustExist.Required)
            apFields.Add(apField, apField.TagName)

            apLayers2.Add(apLayer, apLayer.TagName)
            gpValHash.Add(apLayer.TagName, gpValue)

            Dim exMessage As String = ""
            ' Turns the layer templates and their values into usable layers in the subbasin
            ' spatial reference; a non-empty exMessage aborts the run with an error.
            Dim apLayers As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_mapElementName, apLayers2, gpValHash, exMessage, sr)
            If (exMessage <> "") Then
                message.AddError(2, exMessage)
                Return
            End If

            Dim subbasinLayer As ApLayer = apLayers.GetApLayerByTagName("Subbasin")
            Dim apDALayer As ApLayer
            ' Adds a DrainageArea entry that shares the subbasin layer object and field list, so
            ' both tags resolve to the same data.
            apDALayer = apLayers2.Create("DrainageArea", True)
            apDALayer.pLayer = subbasinLayer.pLayer
            apDALayer.Fields = subbasinLayer.Fields
            apLayers.Add(apDALayer, apDALayer.TagName)


            ' Receives every resolved layer; success is judged only by exMessage staying empty.
            ArcHydroOp.ComputeLongestFlowpath(apLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)
            If (exMessage <> "") Then
                message.AddError(2, exMessage)
                Return
            End If
            Dim rawDEMLayer As ApLayer = apLayers2.GetApLayerByTagName("RawDEM")
            Dim longestFlowPathLayer As ApLayer = apLayers.GetApLayerByTagName("LongestFlowPath")

            ' Must follow the flowpath computation because it reads every feature of the
            ' LongestFlowPath layer. Its returned status string is discarded, and a cancellation
            ' surfaces here through exMessage.
            FlowPathParametersWk(apLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)
            If (exMessage <> "") Then
                message.AddError(2, exMessage)
                Return
            End If

            Dim longestFlowPath As ApLayer = apLayers.GetApLayerByTagName("LongestFlowPath")
            Dim outputVal As IGPValue
            ' Builds a feature layer value from the full path of the output feature class, stores
            ' it in the output parameter and sets the parameter's text form to the same path.
            outputVal = m_gpUtilities.CreateParameterValue(longestFlowPath.FullDataPathFC, New GPFeatureLayerTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
            m_gpUtilities.PackGPValue(outputVal, gpParameter)
            gpParameter.Value.SetAsText(longestFlowPath.FullDataPathFC)
            ' The layer is added and symbolized only when both the utilities and the geoprocessor
            ' allow outputs to be added to the map.
            If m_gpUtilities.CanAddToMap AndAlso m_geoProcessor.AddOutputsToMap Then

                m_gpUtilities.AddToMap(outputVal, longestFlowPath.Name, False, Nothing)

                ApConfigGP.ApplySymbology(m_apProgMgr, longestFlowPath)


            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString)
            ' The full exception text, including the stack, becomes the tool's error message.
            message.AddError(2, ex.ToString)
        End Try

    End Sub

#End Region


#Region "IGPFunction implementation for AO compatibility"

    ''' <summary>
    ''' Like every member of this region, this returns the same result as its IGPFunction2
    ''' counterpart; these members carry no logic of their own.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray

        Get
            Return ParameterInfo
        End Get
    End Property
    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return DialogCLSID

        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return DisplayName

        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        ' Shares the same instance state, so ParameterInfo or ParameterInfo1 must have run on this
        ' instance first.
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName
        Get
            Return Me.FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer
        Get
            Return Me.HelpContext

        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Return Me.HelpFile

        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Return Me.IsLicensed()
    End Function


    Public ReadOnly Property MetadataFile1() As String
        Get
            Return Me.MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Return Me.Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Me.Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region

    ''' <summary>
    ''' For each feature in the LongestFlowPath layer, reads the raw DEM at the line's start, at its
    ''' end and at 10 and 85 percent of its length measured from the end, then stores those
    ''' elevations and two slopes. It uses no instance state, opens its own utilities object and
    ''' edit session, and reports failure or cancellation through exMessage as well as through the
    ''' returned string.
    ''' </summary>
    Public Shared Function FlowPathParametersWk(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String

        Dim gpUtilities As IGPUtilities2 = New GPUtilitiesClass

        Dim outfCursor As IFeatureCursor
        Try
            'update parameters for start and 0.85
            Dim outFlowPathLayer As ApLayer = apLayers.GetApLayerByTagName("LongestFlowPath")
            Dim outfClass As IFeatureClass
            ' Field indices below come from the tag-to-name mapping in this layer's field list;
            ' FindField returns -1 for a name the feature class lacks.
            outfClass = CType(outFlowPathLayer.pLayer, IFeatureLayer).FeatureClass
            Dim lineFacc As IPoint

            Dim outFeat As IFeature
            Dim iterationNum As Long
            'get dem value, slope and other attributes are not needed
            Dim upFieldIndex As Integer
            Dim downFieldIndex As Integer
            Dim slopeFieldIndex As Integer
            Dim slope1085FieldIndex As Integer
            Dim zUnitFactor As Double
            Dim identify As IIdentify
            Dim resultsList As IArray

            Dim demLyr As ApLayer = apLayers.GetApLayerByTagName("RawDEM")
            Dim rLayer As IRasterLayer
            rLayer = CType(demLyr.pLayer, IRasterLayer)
            Dim pDSDEM As IGeoDataset
            ' The raster's dataset is the source from which the Z unit factor is derived.
            pDSDEM = CType(rLayer.Raster, IGeoDataset)

            Dim apField As ApField
            apField = outFlowPathLayer.Fields.GetApFieldByTagName("SLP")
            slopeFieldIndex = outfClass.FindField(apField.Name)

            apField = outFlowPathLayer.Fields.GetApFieldByTagName("ELEVUP")
            upFieldIndex = outfClass.FindField(apField.Name)

            apField = outFlowPathLayer.Fields.GetApFieldByTagName("ELEVDS")
            downFieldIndex = outfClass.FindField(apField.Name)

            apField = outFlowPathLayer.Fields.GetApFieldByTagName("ELEV10")
            Dim elev10FieldIndex As Integer
            elev10FieldIndex = outfClass.FindField(apField.Name)

            apField = outFlowPathLayer.Fields.GetApFieldByTagName("ELEV85")
            Dim elev85FieldIndex As Integer
            elev85FieldIndex = outfClass.FindField(apField.Name)

            apField = outFlowPathLayer.Fields.GetApFieldByTagName("SLP1085")
            slope1085FieldIndex = outfClass.FindField(apField.Name)

            identify = CType(rLayer, IIdentify)
            ' A failure to get the factor is not fatal: the message is logged, a warning is added,
            ' the factor falls back to 1 and exMessage is cleared so the caller does not treat it
            ' as an error.
            zUnitFactor = GDBHelper.ReturnZUnitFactorGP(pDSDEM, messages, exMessage)
            If exMessage <> "" Then
                messages.AddMessage(exMessage)
                messages.AddWarning("Could not obtain Z factor from projection. Using a factor of 1 instead!")
                zUnitFactor = 1
                exMessage = ""
            End If
            'set fcursor
            outfCursor = outfClass.Search(Nothing, False)

            outFeat = outfCursor.NextFeature
            ' The edit session opened here is closed on every exit path: after the loop, on
            ' cancellation and on an exception. It is also ended and reopened every 5000 features.
            gpUtilities.SetupEditSession(outfClass)
            Dim stepPro As IStepProgressor
            If trackcancel Is Nothing = False Then

                ' The cancel tracker doubles as a step progressor that ranges from 0 to the
                ' feature count and advances once per feature.
                stepPro = trackcancel
                stepPro.MinRange = 0
                stepPro.MaxRange = outfClass.FeatureCount(Nothing)
                stepPro.StepValue = 1
                stepPro.Message = "Computing longest flowpath parameters.."
                stepPro.Position = 0
                stepPro.Show()
            End If

            messages.AddMessage("Computing longest flowpath parameters..")

            Do Until outFeat Is Nothing
                'is cancelled requested?
                If trackcancel Is Nothing = False Then
                    ' On cancel, the edit session is closed and the message is both returned and
                    ' placed in exMessage; the Finally block still releases the cursor.
                    If trackcancel.Continue = False Then
                        exMessage = "Operation cancelled by the user!"
                        gpUtilities.CleanupEditSession()
                        Return exMessage
                    End If
                End If

                ' Each elevation defaults to 0, so a point with no identify result or a NoData
                ' cell contributes 0 to the slopes.
                Dim minz As Double = 0
                Dim maxz As Double = 0
                Dim minz10 As Double = 0
                Dim minz85 As Double = 0
                Dim slope As Double
                Dim slope1085 As Double

                Dim flowLine2 As ICurve
                ' The curve's from point is treated as the upstream end (ELEVUP, maxz) and its to
                ' point as the downstream end (ELEVDS, minz).
                flowLine2 = CType(outFeat.ShapeCopy, ICurve)
                lineFacc = flowLine2.FromPoint

                Dim lineTofacc As IPoint = flowLine2.ToPoint
                Dim resultsList2 As IArray
                Dim pospoint10 As IPoint
                Dim pospoint85 As IPoint

                pospoint10 = New ESRI.ArcGIS.Geometry.Point
                pospoint85 = New ESRI.ArcGIS.Geometry.Point
                ' With asRatio set, 0.9 and 0.15 are fractions of the length from the from point,
                ' which places the points 10 and 85 percent of the way up from the to point;
                ' esriNoExtension keeps both points on the line.
                flowLine2.QueryPoint(esriSegmentExtension.esriNoExtension, 0.9, True, pospoint10)
                flowLine2.QueryPoint(esriSegmentExtension.esriNoExtension, 0.15, True, pospoint85)

                'query demValue

                resultsList = identify.Identify(CType(lineFacc, ESRI.ArcGIS.Geometry.IGeometry))
                If resultsList Is Nothing = False Then
                    Dim rIdObj As IRasterIdentifyObj
                    rIdObj = CType(resultsList.Element(0), IRasterIdentifyObj)
                    If rIdObj.MapTip <> "NoData" Then
                        'conv_factor is based on the units of the zfoc of the raw dem, which usually is feet
                        maxz = CDbl(rIdObj.MapTip)
                        maxz = maxz * zUnitFactor
                    End If
                End If

                resultsList = identify.Identify(CType(lineTofacc, ESRI.ArcGIS.Geometry.IGeometry))
                If resultsList Is Nothing = False Then
                    Dim rIdObj As IRasterIdentifyObj
                    rIdObj = CType(resultsList.Element(0), IRasterIdentifyObj)
                    If rIdObj.MapTip <> "NoData" Then
                        'conv_factor is based on the units of the zfoc of the raw dem, which usually is feet
                        minz = CDbl(rIdObj.MapTip)
                        minz = minz * zUnitFactor

                    End If
                End If

                resultsList2 = identify.Identify(CType(pospoint10, ESRI.ArcGIS.Geometry.IGeometry))

                If resultsList2 Is Nothing = False Then
                    Dim rIdObj As IRasterIdentifyObj
                    rIdObj = CType(resultsList2.Element(0), IRasterIdentifyObj)
                    If rIdObj.MapTip <> "NoData" Then
                        'conv_factor is based on the units of the zfoc of the raw dem, which usually is feet
                        minz10 = CDbl(rIdObj.MapTip)
                        minz10 = minz10 * zUnitFactor

                    End If
                End If

                resultsList2 = identify.Identify(CType(pospoint85, ESRI.ArcGIS.Geometry.IGeometry))

                If resultsList2 Is Nothing = False Then
                    Dim rIdObj As IRasterIdentifyObj
                    rIdObj = CType(resultsList2.Element(0), IRasterIdentifyObj)
                    If rIdObj.MapTip <> "NoData" Then
                        'conv_factor is based on the units of the zfoc of the raw dem, which usually is feet
                        minz85 = CDbl(rIdObj.MapTip)
                        minz85 = minz85 * zUnitFactor

                    End If
                End If

                ' Average slope over the whole line; for example, maxz 150, minz 110 and length
                ' 2000 give 0.02. A zero-length line yields an infinite or NaN double rather than
                ' an exception.
                slope = (maxz - minz) / flowLine2.Length
                outFeat.Value(slopeFieldIndex) = slope
                outFeat.Value(upFieldIndex) = maxz
                outFeat.Value(downFieldIndex) = minz
                ' The feature is stored once here and again after the 10-85 values are set.
                outFeat.Store()

                ' The 10 and 85 percent points lie 0.75 of the length apart. For example, minz85
                ' 140, minz10 115 and length 2000 give 25 / 1500, about 0.0167.
                slope1085 = (minz85 - minz10) / (flowLine2.Length * 0.75)
                outFeat.Value(slope1085FieldIndex) = slope1085
                outFeat.Value(elev10FieldIndex) = minz10
                outFeat.Value(elev85FieldIndex) = minz85
                outFeat.Store()

                iterationNum = iterationNum + 1
                'if operation per feature then stop edit session
                If iterationNum = 5000 Then
                    gpUtilities.CleanupEditSession()
                    gpUtilities.SetupEditSession(outfClass)
                    iterationNum = 0
                End If

                If trackcancel Is Nothing = False Then
                    stepPro.Step()
                End If
                'set fsNode to the next node
                outFeat = outfCursor.NextFeature
            Loop
            If trackcancel Is Nothing = False Then
                stepPro.Hide()
            End If
            gpUtilities.CleanupEditSession()

            ' Released and cleared here so that the Finally block, which repeats the check, does
            ' not release the cursor again.
            If outfCursor Is Nothing = False Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(outfCursor)
                outfCursor = Nothing
            End If
            ' Execute ignores this string and checks only exMessage.
            Return "Computing longest flowpath parameters completed successfully!"
        Catch ex As Exception
            ' Any exception closes the edit session through the overload that takes True, and the
            ' exception's full text is returned in exMessage, which Execute reports as an error.
            gpUtilities.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Also runs on the cancel and exception paths, so the COM cursor is released exactly
            ' once.
            If outfCursor Is Nothing = False Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(outfCursor)
                outfCursor = Nothing
            End If
        End Try
    End Function

End Class
