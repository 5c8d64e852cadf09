' Defines a geoprocessing tool that accumulates numeric source-layer attributes into target
' fields, guided by a trace layer's HYDROID and next-down ID fields. ParameterInfo builds five
' parameters: trace layer, NextDownID field, source layer, a five-column attribute value table and
' a derived output. It also records their positions in the index fields that Validate,
' UpdateParameters, UpdateMessages and Execute all read, so it must run before them.
' UpdateParameters fills empty values from the Arc Hydro configuration on its first call and
' rebuilds the value table's field lists whenever the source layer changes. Execute turns the
' value table rows into ApParams through String2ApParams, resolves the layers, checks with
' CheckRelatedLayer that differing trace and source feature classes are related, and then calls
' ApConfigGPSS.AccumulateAttributes.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesGDB

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.PRIREFEN.ApFramework.ApUtilsGISGen
Imports ESRI.PRIREFEN.ApFramework.ILayerGeneralized
Imports ESRI.PRIREFEN.ApFramework.LayerGeneralized

Imports ESRI.ArcGIS.ADF
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' The Guid must equal ClassId below; ClassInterfaceType.None exposes the class to COM only through
''' the implemented IGPFunction2 interface.
''' </summary>
<Guid("bc11f9f6-c129-4764-b8c2-de70e8b4a379")> _
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class AHAccumulateMultipleAttributes
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Public Const ClassId As String = "bc11f9f6-c129-4764-b8c2-de70e8b4a379"
    Public Const InterfaceId As String = "f1a45112-3b17-4098-9d18-04d36fc9a6c8"
    Public Const EventsId As String = "c2af0a5d-358d-479f-8147-9c9459f75bf4"

#Region "class properties"
    Private Const C_SplitFT As String = "_FS"
    ' weighted average field is a coded valued domain

    Private idebug As Integer

    'Change the following for every geoprocessing tool
    Private m_metaDataFile As String = "AccumulateMultipleAttributes_archydro.xml" 'replace with the gp tool's metadata file if available

    ''' <summary>
    ''' HelpContext returns this value, narrowing the Long to an Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60020016 'replace with the gp tool's help context id

    ''' <summary>
    ''' Created lazily inside ParameterInfo. Validate and Execute call it without a null check, so
    ''' ParameterInfo has to have run first, which Validate ensures through m_parameters.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' Holds the ParameterInfo definitions until UpdateParameters first runs and replaces them with
    ''' the dialog's own values. InternalValidate in Validate and Execute checks the incoming values
    ''' against whichever array it holds.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray

    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

    ''' <summary>
    ''' Full path of ArcHydroTools.xml, set only when no program manager was found in the map and a
    ''' new one had to load the file.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Map element name, filled only when an existing program manager was found. GetApLayer and
    ''' GetApLayersByGPValueCollection receive it to pick configured layers.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Config node name returned by LoadXml. It stays Nothing until a manager is created here, and
    ''' it is passed back into GetProgMgrInMap on every later lookup.
    ''' </summary>
    Private m_configNodeName As String

    Private m_tracetypeIndex As Integer
    ''' <summary>
    ''' These indexes are assigned in ParameterInfo in the same order as the parameters are added (0
    ''' trace layer, 1 NextDownID field, 2 source layer, 3 attribute table, 4 output). They must be
    ''' kept in step with that order.
    ''' </summary>
    Private m_tracelayerindex As Integer
    Private m_tracelayernextdownfieldIndex As Integer

    Private m_sourcelayerIndex As Integer
    Private m_targetoutputIndex As Integer
    ''' <summary>
    ''' A nonzero value means the tool is uninitialised: ParameterInfo then builds generic
    ''' parameters without reading the configuration and caches them. UpdateParameters sets it to 0
    ''' on its first call, after which ParameterInfo rebuilds the list with configured default
    ''' layers on every call.
    ''' </summary>
    Private m_iInitTool As Integer = -9999
    ''' <summary>
    ''' Cache of the uninitialised parameter list, returned directly by later ParameterInfo calls
    ''' until m_iInitTool becomes 0.
    ''' </summary>
    Private m_parametersInit As ESRI.ArcGIS.esriSystem.IArray
    Private m_attributesIndex As Integer
    ''' <summary>
    ''' Last source layer text seen by UpdateParameters. It starts as Nothing, and VB string
    ''' comparison treats Nothing as "", so an empty source layer on the first call does not trigger
    ''' a domain rebuild.
    ''' </summary>
    Private m_sourcelayerPrevious As String

#End Region

#Region " Interface Implementations "

    'Change the following functions for each geoprocessing tool
    Public ReadOnly Property Name() As String _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            ' Must match factoryName in FullName, which the function factory uses to look the tool
            ' up.
            Return "AccumulateMultipleAttributes" 'the local name of the gp tool
        End Get
    End Property


    Public ReadOnly Property DisplayName() As String _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Accumulate Multiple Attributes" 'the display name of the gp tool
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray _
        Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try
                ' The utilities object is created on first use because every other method depends
                ' on it.
                If (m_gpUtilities Is Nothing) Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                If (m_iInitTool = 0) Then

                    ' Looks for a program manager already registered in the map under the current
                    ' config node name. On the very first call that name may still be Nothing.
                    m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                    If (m_apProgMgr Is Nothing) Then
                        ' No manager was found, so a new one loads ArcHydroTools.xml from the
                        ' application path; LoadXml returns the config node name that later
                        ' lookups reuse.
                        m_apProgMgr = New ApProgworkMgr
                        m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                        m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                    Else
                        ' With an existing manager, the project name is taken from the active
                        ' map's element name so configured layers can be found for that map.
                        m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                    End If

                Else
                    ' Before initialisation, a cached list is returned so the uninitialised list
                    ' is built at most once.
                    If (Not m_parametersInit Is Nothing) Then Return m_parametersInit
                End If
                Dim parameters As ESRI.ArcGIS.esriSystem.IArray = New ESRI.ArcGIS.esriSystem.ArrayClass
                Dim paramTraceLayer As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                Dim paramTargetOutput As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameterClass

                Dim pApLayer As ApLayer
                Dim sLayerTag As String

                ' Only after initialisation is the configuration asked for a default trace layer;
                ' otherwise pApLayer stays Nothing and the generic fallback below is used.
                If (Me.m_iInitTool = 0) Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "TraceLayer", _
                                                    sLayerTag, True, ApLayer.ApLayerType.AH_StreamLine, esriGeometryType.esriGeometryPoint, _
                                                    Nothing, Nothing, Nothing)
                End If
                ' Fallback when the configuration has no entry or was not consulted: a generic
                ' layer tagged "TraceLayer" gives a parameter with no preset value.
                If (pApLayer Is Nothing) Then
                    pApLayer = New ApLayer
                    pApLayer.TagName = "TraceLayer"
                    pApLayer.LayerType = ApLayer.ApLayerType.AH_GenLayer
                End If


                ' The name "in_tracinglayer_features" is the key that the NextDownID field
                ' parameter depends on below.
                paramTraceLayer = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_tracinglayer_features",
                                                              esriGPParameterDirection.esriGPParameterDirectionInput,
                                                                 esriGPParameterType.esriGPParameterTypeRequired, Me.m_iInitTool)
                parameters.Add(paramTraceLayer)
                Me.m_tracelayerindex = 0

                'TraceLayer NextDownID Field
                Dim paramTraceLayerField As IGPParameterEdit3 = New GPParameterClass
                ' An optional field parameter preset to "NEXTDOWNID" and limited by the numeric
                ' field domain that ReturnNumericFieldDomain builds. Execute reads its text as the
                ' next-down field name.
                paramTraceLayerField = ApConfigGP.GetGPParameterField(ApConfigGP.ReturnNumericFieldDomain(0), "NEXTDOWNID", "nextDownID_field", "NextDownID Field", _
                                                                       esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                       esriGPParameterType.esriGPParameterTypeOptional)

                ' The dependency makes the dialog list this field's choices from the trace layer's
                ' schema.
                paramTraceLayerField.AddDependency("in_tracinglayer_features")
                parameters.Add(paramTraceLayerField)
                Me.m_tracelayernextdownfieldIndex = 1

                ' Cleared so the fallback test for the source layer is not satisfied by the trace
                ' layer object left over from above.
                pApLayer = Nothing

                If (Me.m_iInitTool = 0) Then
                    pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, "SourceLayer", _
                                                    sLayerTag, True, ApLayer.ApLayerType.AH_StreamLine, esriGeometryType.esriGeometryPoint, _
                                                    Nothing, Nothing, Nothing)

                End If

                If (pApLayer Is Nothing) Then
                    pApLayer = New ApLayer
                    pApLayer.TagName = "SourceLayer"
                    pApLayer.LayerType = ApLayer.ApLayerType.AH_GenLayer
                End If

                Dim paramsourceLayer As IGPParameterEdit3
                paramsourceLayer = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_sourcelayer_features",
                                                              esriGPParameterDirection.esriGPParameterDirectionInput,
                                                                 esriGPParameterType.esriGPParameterTypeRequired, Me.m_iInitTool)
                parameters.Add(paramsourceLayer)
                ' Execute and UpdateParameters read the source layer at this index.
                Me.m_sourcelayerIndex = 2

                Dim parameter3 As ESRI.ArcGIS.Geoprocessing.IGPValueTable
                ' The value table has five columns in this order: Source Layer, Source Field,
                ' Accumulation Type, Target Field, Weighted Average Field. Execute reads tokens 1,
                ' 3 and 4 of each row by position, so the column order must not change.
                parameter3 = New GPValueTableClass

                Dim valueTable3Type As ESRI.ArcGIS.Geoprocessing.IGPValueTableType
                valueTable3Type = New GPValueTableTypeClass

                Dim DatasetType As IGPFeatureLayerType
                Dim DatasetDataType As IGPDataType
                DatasetType = New ESRI.ArcGIS.Geoprocessing.GPFeatureLayerType
                ' Column 0 holds a feature layer. Execute drops this token before parsing, so
                ' String2ApParams never sees it.
                valueTable3Type.AddDataType(DatasetType, "Source Layer", 50, Nothing)
                parameter3.AddDataType(DatasetType)

                ' Add multiple fields to the value table.
                Dim stringType As ESRI.ArcGIS.Geodatabase.IGPDataType = New GPStringTypeClass
                valueTable3Type.AddDataType(stringType, "Source Field", 50, Nothing)
                parameter3.AddDataType(stringType)

                '' 3
                '' attribute list
                Dim operatorString As ESRI.ArcGIS.Geodatabase.IGPDataType
                operatorString = New GPStringTypeClass

                Dim saOperationValues() As String
                Dim iOperationValues() As Integer
                Dim operatorDomain As ESRI.ArcGIS.Geodatabase.IGPDomain
                Dim saOperationList = New GPCodedValueDomainClass

                ' Fills the string and integer arrays from the ApParamOP enumeration; its names
                ' become the coded string domain for the Accumulation Type column. String2ApParams
                ' maps the chosen name back with EnumGetValue.
                ApConfigBasic.EnumsGet(GetType(ApParamFeature.ApParamOP), saOperationValues, iOperationValues)
                operatorDomain = ApConfigGP.ReturnStringDomain(saOperationValues)

                valueTable3Type.AddDataType(operatorString, "Accumulation Type", 50, Nothing)
                parameter3.AddDataType(operatorString)

                '' 4
                '' Target Attribute
                valueTable3Type.AddDataType(stringType, "Target Field", 50, Nothing)
                parameter3.AddDataType(stringType)

                '' 5
                '' Target weight Attribute
                valueTable3Type.AddDataType(stringType, "Weighted Average Field", 50, Nothing)
                parameter3.AddDataType(stringType)

                '' Third parameter, a column with a field selector
                Dim fsdomain As ESRI.ArcGIS.Geodatabase.IGPDomain = ApConfigGP.ReturnNumericFieldDomain(3)
                paramsourceLayer = New GPParameterClass
                paramsourceLayer = ApConfigGP.GetGPParameterField(fsdomain, "", "source_field", "Source Field", _
                                                                      esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                      esriGPParameterType.esriGPParameterTypeRequired)

                paramsourceLayer.AddDependency("in_sourcelayer_features")

                Dim saLayersValues() As String
                Dim iLayerValues() As Integer
                Dim operationsDomain As ESRI.ArcGIS.Geodatabase.IGPDomain
                Dim LayersValues = New GPCodedValueDomainClass

                operationsDomain = ApConfigGP.ReturnStringDomain(New String() {"Elev", "DrnArea", vbNullString})

                ' The composite domain has one slot per value table column, in column order: slot
                ' 0 is empty for the layer column, 2 holds the operator names, and 1, 3 and 4
                ' start with a placeholder string domain. UpdateParameters later replaces slots 1,
                ' 3 and 4 with the source layer's numeric field names.
                Dim fieldDomain As IGPCompositeDomain
                fieldDomain = New GPCompositeDomain
                fieldDomain.AddDomain(Nothing)
                fieldDomain.AddDomain(operationsDomain)
                fieldDomain.AddDomain(operatorDomain)
                fieldDomain.AddDomain(operationsDomain)
                fieldDomain.AddDomain(operationsDomain)

                fsdomain = ApConfigGP.ReturnNumericFieldDomain(3)
                paramsourceLayer = New GPParameterClass
                paramsourceLayer = ApConfigGP.GetGPParameterField(fsdomain, "", "weightedaverage_field", "Weighted Average Field", _
                                                                      esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                      esriGPParameterType.esriGPParameterTypeOptional)

                paramsourceLayer.AddDependency("in_sourcelayer_features")

                fsdomain = ApConfigGP.ReturnNumericFieldDomain(0)
                paramsourceLayer = New GPParameterClass
                paramsourceLayer = ApConfigGP.GetGPParameterField(fsdomain, "", "target_field", "Target Field", _
                                                                      esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                                      esriGPParameterType.esriGPParameterTypeRequired)

                paramsourceLayer.AddDependency("in_target_features")


                '' create input parameter
                Dim paramAttributes As IGPParameterEdit3 = New GPParameterClass()
                ' The in_attributes value arrives in Execute as rows separated by ";" with
                ' space-separated columns.
                paramAttributes.Name = "in_attributes"
                paramAttributes.DisplayName = "Attributes to Accumulate"
                paramAttributes.DataType = valueTable3Type
                ' Starts with an empty value table carrying the five column types, so the dialog
                ' shows an empty grid.
                paramAttributes.Value = parameter3
                paramAttributes.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                paramAttributes.Enabled = True
                paramAttributes.ParameterType = esriGPParameterType.esriGPParameterTypeRequired

                paramAttributes.Domain = fieldDomain
                parameters.Add(paramAttributes)

                ' Execute reads the value table from this index twice: once to register fields and
                ' once to build the ApParams string.
                Me.m_attributesIndex = 3

                ' A derived output parameter. UpdateParameters copies the source layer's schema
                ' into it, matching Execute, which writes the target fields into the source layer.
                paramTargetOutput = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_target_features", "Output Target Features")
                parameters.Add(paramTargetOutput)
                Me.m_targetoutputIndex = 4
                ' Only the uninitialised list is cached. After initialisation each call rebuilds
                ' the list so configured defaults are read again.
                If (Me.m_iInitTool <> 0) Then
                    Me.m_parametersInit = parameters
                End If

                Return parameters

            Catch ex As Exception
                ' The exception is only logged; since the Get then ends without a Return, the
                ' caller receives Nothing.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forces a collection and waits for finalizers so COM wrappers created while
                ' building the parameters are released promptly.
                GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, _
                                    ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
                                        As ESRI.ArcGIS.Geodatabase.IGPMessages _
                                            Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Makes sure ParameterInfo has run, which also creates m_gpUtilities and sets the
            ' index fields, before anything else uses them.
            If (m_parameters Is Nothing) Then m_parameters = ParameterInfo

            If (updateValues = True) Then  'True only if the parameters value was changed in the UI
                Call UpdateParameters(paramvalues, envMgr)  'this is where the ArcShyd smarts are
            End If

            'This locates content in the "esriGPMessageName_Value"
            Dim returnMessages As ESRI.ArcGIS.Geodatabase.IGPMessages

            ' InternalValidate checks paramvalues against the definitions in m_parameters and
            ' returns one message per parameter, which UpdateMessages then adjusts by index.
            returnMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'save IGPMessage FieldInfo. This data can be seen in the "esriGPMessageName_Info"
            Call UpdateMessages(paramvalues, envMgr, returnMessages)

            Return returnMessages
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' On failure the framework messages are discarded and a new list with a single error
            ' (code 2) carrying the exception text is returned.
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                                ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) _
                                    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute

        Dim pDEnvironment As ESRI.ArcGIS.Geometry.ISpatialReference

        Try

            Dim returnErrorCode As Integer = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr).MaxSeverity

            'now this should be initialized
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            ' create new progress manager if ArcHydroTolls was not started 
            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Else
                ' retrieve configNode name if m_ahProgMgr is not Nothing
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'Service side script tool parameters.
            'paramvalues.Count = 5
            '(0) Trace Layer
            '(1) NextDownID field
            '(2) Source Layer
            '(3) Attribute list
            '(4) Target Output

            Dim Param As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_tracelayerindex)
            ' The trace layer value is stored under the "TraceLayer" tag below so the layer
            ' resolver can match it with its field specification.
            Dim Valueinput As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(Param)
            ' Stays 0 in this method, so the NextDownID field below is always registered as a
            ' field that must exist.
            Dim bTracelayerEnvironment As Integer = 0

            Dim fieldName As String
            Param = paramvalues.Element(m_tracelayernextdownfieldIndex)
            fieldName = m_gpUtilities.UnpackGPValue(Param).GetAsText

            Param = paramvalues.Element(m_sourcelayerIndex)
            Dim sourceValueinput As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(Param)
            ' The source layer's spatial reference is passed as the environment to
            ' GetApLayersByGPValueCollection and is released in Finally.
            pDEnvironment = CType(sourceValueinput, ESRI.ArcGIS.Geodatabase.IDEGeoDataset).SpatialReference

            Dim sSourceField As String
            Dim sWeightField As String
            Dim sTargetField As String
            Dim summarizeOp As ApConfigGP.ApSummarizeOperation
            Dim targetValueinput As ESRI.ArcGIS.Geodatabase.IGPValue
            ' The value table's rows ("layer field operation target weight") give the source, weight
            ' and target fields; the targets go into the source layer, from which the output derives.
            Dim sRows() As String = m_gpUtilities.UnpackGPValue(paramvalues.Element(m_attributesIndex)).GetAsText.Split(";"c)
            ' The target is the same value as the source, so the target fields are created in the
            ' source layer, which is also what the derived output shows.
            targetValueinput = sourceValueinput

            ' Maps each ApLayer tag to its GP value. GetApLayersByGPValueCollection pairs each
            ' tag's field specification with the matching input.
            Dim tableNames As Hashtable = New Hashtable
            Dim TheApLayers As New ApLayers

            'first  Tag name is used to set up queued layers
            Dim pApLayer As ApLayer
            pApLayer = TheApLayers.Create("TraceLayer", True)
            Dim pApFields As ApFields = pApLayer.Fields
            ' HYDROID must exist on the trace layer; AccumulateAttributes receives "HYDROID" as
            ' the ID field name.
            Dim pApField As ApField = pApFields.Create("HYDROID", ApField.ApFieldMustExist.MUSTEXIST)
            pApFields.Add(pApField, pApField.TagName)
            If (bTracelayerEnvironment = 0) Then
                pApField = pApFields.Create(fieldName, ApField.ApFieldMustExist.MUSTEXIST)
                pApFields.Add(pApField, pApField.TagName)
            End If

            TheApLayers.Add(pApLayer, pApLayer.TagName)
            tableNames.Add(pApLayer.TagName, Valueinput)

            'second table is static just use with value tables
            pApLayer = TheApLayers.Create("SourceLayer", True)
            pApFields = pApLayer.Fields
            For Each sRow As String In sRows
                ' Padding with " # # # #" makes sure indices 1 to 4 exist even when trailing
                ' columns were left out. For example, "Streams Elev SUM AccElev" becomes "Streams
                ' Elev SUM AccElev # # # #", so sCols(4) is "#" and no weight field is registered.
                Dim sCols() As String = (sRow & " # # # #").Split(" "c)
                sSourceField = sCols(1)
                sWeightField = sCols(4)
                ' The chosen operation only decides whether a weight field must also exist. It
                ' applies when the weight column is neither empty nor "#"; the actual accumulation
                ' operator comes from String2ApParams.
                summarizeOp = If(sWeightField <> "#" AndAlso sWeightField <> "", ApConfigGP.ApSummarizeOperation.ApWeightedAverage, ApConfigGP.ApSummarizeOperation.ApSum)
                pApField = pApFields.Create(sSourceField, ApField.ApFieldMustExist.MUSTEXIST)
                pApFields.Add(pApField, pApField.TagName)

                If summarizeOp = ApConfigGP.ApSummarizeOperation.ApWeightedAverage Then
                    pApField = pApFields.Create(sWeightField, ApField.ApFieldMustExist.MUSTEXIST)
                    pApFields.Add(pApField, pApField.TagName)
                End If
            Next

            TheApLayers.Add(pApLayer, pApLayer.TagName)
            tableNames.Add(pApLayer.TagName, sourceValueinput)


            pApLayer = TheApLayers.Create("TargetLayer", True)
            pApFields = pApLayer.Fields
            For Each sRow As String In sRows
                sTargetField = (sRow & " # # # #").Split(" "c)(3)
                ' Target fields are created as Double if missing, so each row's result can hold
                ' fractional values such as weighted averages.
                pApField = pApFields.Create(sTargetField, ApField.ApFieldMustExist.CREATEIFNOTEXIST, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble)
                pApFields.Add(pApField, pApField.TagName)
            Next

            TheApLayers.Add(pApLayer, pApLayer.TagName)
            tableNames.Add(pApLayer.TagName, targetValueinput)

            Dim debugLevel As Integer
            ' A ProgDebug parameter in the configuration that parses as an integer overrides the
            ' application-wide debug level. Otherwise the current application level is used.
            If Not Integer.TryParse(ApConfigWork.pApProgMgr.GetProgramParam(ApConfigWork.GetConfigNodeName("ArcHydroTools.xml"), "ProgDebug", ""), debugLevel) Then
                debugLevel = ApConfig.AppDebugLevel
            Else
                ApConfig.AppDebugLevel = debugLevel
            End If

            Dim sMsg As String
            Dim pApLayers As ApLayers
            ' Resolves the three tagged specifications against their GP values and checks the
            ' required fields. Any problem comes back in sMsg and stops the run with error code 2.
            pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, Me.m_configNodeName, Me.m_ahProjName, TheApLayers, _
                                                                  tableNames, sMsg, pDEnvironment, "", False)
            'we need to loop thought the pApLayers as it may contains multiple layers; the same is true for af

            If sMsg <> "" Then
                message.AddError(2, sMsg)
                Exit Sub
            End If

            ' verify layer names
            Dim apLayer1, apLayer2 As ApLayer
            Dim pFc1, pFC2 As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim pFL1, pFL2 As ESRI.ArcGIS.Carto.IFeatureLayer
            apLayer1 = pApLayers.GetApLayerByTagName("TraceLayer")
            pFL1 = apLayer1.pLayer
            apLayer2 = pApLayers.GetApLayerByTagName("SourceLayer")
            pFL2 = apLayer2.pLayer
            pFC2 = pFL2.FeatureClass

            ' pFL1b refers to the source layer, so pFCT and pFCS below both refer to the source
            ' feature class, and AccumulateAttributes receives the source layer as its first two
            ' arguments.
            Dim pFL1b As IFeatureLayer = pFL2

            ' The relationship check runs only when the trace and source layers come from
            ' different feature class paths. A single feature class serving as both is accepted as
            ' it is.
            If apLayer1.FullDataPathFC() <> apLayer2.FullDataPathFC() Then
                sMsg = ""
                ' CheckRelatedLayer returns -1 either with its own message (different workspaces)
                ' or with none (no relationship found), in which case a generic message is built
                ' here.
                If CheckRelatedLayer(pFL1.FeatureClass, pFC2, sMsg) = -1 Then
                    If sMsg = "" Then
                        sMsg = "No relationship was found between " + apLayer1.Name + " and " + apLayer2.Name + "."
                    End If
                    message.AddError(2, sMsg)
                    Exit Sub
                End If
            End If

            Dim sTlayerFields() As String, sfield As String
            Dim ipos As Integer
            pFc1 = pFL1.FeatureClass
            Dim pFCT As ESRI.ArcGIS.Geodatabase.IFeatureClass = pFC2
            Dim pFCS As ESRI.ArcGIS.Geodatabase.IFeatureClass = pFL1b.FeatureClass

            'source fields parameters
            Dim sAttributes As String
            Param = paramvalues.Element(m_attributesIndex)
            ' The value table text is read again here to build the input for String2ApParams.
            sTlayerFields = m_gpUtilities.UnpackGPValue(Param). _
                    GetAsText.Split(";"c)
            For ipos = 0 To sTlayerFields.Length - 1
                ' Each row's column 0 (the layer) is dropped and tokens 1 onward are rejoined with
                ' spaces. For example, "Streams Elev SUM AccElev #" becomes "Elev SUM AccElev #",
                ' which is the name, operator, target, weight layout String2ApParams expects.
                Dim attributefields() As String = sTlayerFields(ipos).Split(" "c)
                sfield = ""
                For icnt = 1 To attributefields.Length - 1
                    If icnt = 1 Then
                        sfield = attributefields(icnt)
                    Else
                        sfield = sfield + " " + attributefields(icnt)
                    End If
                Next

                ' Split always returns at least one element, so sAttributes is assigned on the
                ' first pass; later rows are appended with ";".
                If ipos = 0 Then
                    sAttributes = sfield
                Else
                    sAttributes &= ";" & sfield
                End If
            Next

            Dim smgs1 As String = ""
            ' String2ApParams is called with its default separators, ";" between rows and " "
            ' between columns. Any conflict it reports stops the run with error code -930.
            Dim sourceFields As ApParamFeature.ApParams = Me.String2ApParams(sAttributes, , , smgs1)

            If (smgs1 <> "") Then
                message.AddError(-930, smgs1)
                Exit Sub
            End If

            Dim sFieldFound As String
            ' Resolves field indexes on the source feature class. When that fails, an error is
            ' added here only if none of the source fields were found; any other failure ends the
            ' run without an error added here.
            If Not sourceFields.UpdateFieldIndex(pFCT, pFCS, sFieldFound, message) Then
                Dim sMissing As String = ""
                If sourceFields.NumberOfSourceFieldsFound(sMissing) = 0 Then
                    message.AddError(-718, "None of the source fields were found in " + pFC2.AliasName + vbCrLf & sMissing)
                End If
                Exit Sub
            End If

            ' Runs the accumulation with the source layer, trace layer, parsed field groups,
            ' HYDROID and next-down field names, and the "FEATUREID" field name, passing the
            ' cancel tracker, message list and debug level through.
            ApConfigGPSS.AccumulateAttributes(pFL2, pFL1b, pFL1, sourceFields, "HYDROID", fieldName, 12000, "FEATUREID", trackcancel, message, debugLevel)
            If (sMsg <> "") Then
                message.AddError(2, sMsg)
                Exit Sub
            End If

            ' When Arc Hydro's program manager is present in the map, the table of contents is
            ' switched to its first contents view and refreshed.
            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                With m_apProgMgr.pMxDoc
                    'Set the contents view panel to geography. 
                    'change the below method to .set_ContentsView(1,...) if you want to change the tablepanel:
                    Dim contentsViewMap1 As ESRI.ArcGIS.ArcMapUI.IContentsView = .ContentsView(0)
                    .CurrentContentsView = contentsViewMap1
                    'Refresh the contents view panel
                    .UpdateContents()
                End With
            End If

        Catch ex As Exception
            ' Any exception becomes error code 2 carrying the full exception text, including the
            ' stack trace.
            message.AddError(2, ex.ToString)
        Finally
            'MAKE sure to release any COM objects created by the GP object
            If Not pDEnvironment Is Nothing Then
                ' The spatial reference COM object is released here whether the run succeeded or
                ' failed.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDEnvironment)
                pDEnvironment = Nothing
            End If

        End Try

    End Sub
    ''' <summary>
    ''' Builds one ApParam per distinct source field name, with each row appending an ApParamT
    ''' (operator and target name) to it. For "Elev SUM AccElev #;Elev MEAN AvgElev Area", the first
    ''' row creates Elev with no weight; the second adds weight Area, sets the weight-conflict text
    ''' in smgs because SUM already exists, and still appends MEAN to AvgElev. Parsing continues
    ''' after a conflict, and the caller rejects any result that comes with a nonempty smgs.
    ''' </summary>
    Public Function String2ApParams(ByVal sFields As String, Optional ByVal ItemSep As String = ";", Optional ByVal FieldSep As String = " ", Optional ByRef smgs As String = "") As ApParamFeature.ApParams
        Dim res As New ApParamFeature.ApParams
        Try
            Dim sParamItems() As String
            Dim sment As ApParamFeature.ApParam
            Dim ssenstmp() As String
            Dim ipos As Integer, ii As Integer
            Dim sName As String
            Dim sentPrj As ApParamFeature.ApParamT
            Dim iPrjOpType As Integer
            Dim sOPType As String
            Dim sWeightField As String
            ' ToCharArray makes every character of ItemSep and FieldSep a separator. A row with
            ' fewer than three tokens throws at ssenstmp(1) or ssenstmp(2). The Catch logs it and
            ' reports it through smgs, and the entries parsed up to that point are returned.
            sParamItems = sFields.Split(ItemSep.ToCharArray)
            For ii = 0 To sParamItems.Length - 1
                ssenstmp = sParamItems(ii).Split(FieldSep.ToCharArray)
                ipos = ssenstmp.Length
                ' Split always returns at least one element, so this test always passes.
                If ipos > 0 Then
                    sName = ssenstmp(0)
                    If Not res.ContainsKey(sName) Then
                        sment = New ApParamFeature.ApParam
                        sment.Name = sName
                        ' A weight is read only when a fourth token exists, and "#" or "" mean no
                        ' weight.
                        If ipos > 3 Then
                            sWeightField = ssenstmp(3)
                            If (sWeightField <> "#" AndAlso sWeightField <> "") Then
                                sment.WeightField = sWeightField
                            End If
                        End If

                        res.Add(sName, sment)

                    Else
                        sment = res(sName)
                        If ipos > 3 Then
                            sWeightField = ssenstmp(3)
                            If (sWeightField <> "#" AndAlso sWeightField <> "") Then
                                ' The first weight given for a source field that already has SUM
                                ' or MEAN entries recorded without one is reported as a conflict.
                                ' The weight is still stored.
                                If (sment.WeightField = "") Then
                                    For Each sentPrj In sment.lApParamT
                                        If (sentPrj.OPType = ApParamFeature.ApParamOP.SUM Or sentPrj.OPType = ApParamFeature.ApParamOP.MEAN) Then
                                            smgs = "Cannot have at the same time a weight field or no weight field for a given source field for the operators MEAN and SUM."
                                        End If
                                    Next
                                    sment.WeightField = sWeightField
                                ElseIf (Trim(UCase(sment.WeightField)) <> Trim(UCase(sWeightField))) Then
                                    smgs = "Different weight fields are used for the same parameter."
                                End If
                            End If
                        End If
                    End If
                    If Not sment Is Nothing Then
                        sOPType = ssenstmp(1).ToUpper()
                        ' The operator token is uppercased before lookup, so a value such as "sum"
                        ' matches the ApParamOP name SUM.
                        iPrjOpType = CType(ApConfigBasic.EnumGetValue(GetType(ApParamFeature.ApParamOP), sOPType), Integer)
                        sentPrj = New ApParamFeature.ApParamT
                        sentPrj.OPType = CType(iPrjOpType, ApParamFeature.ApParamOP)
                        sentPrj.Name = ssenstmp(2)
                        sment.lApParamT.Add(sentPrj)
                    End If

                End If
            Next
        Catch ex As Exception
            ApConfig.Write2Log("String2ApParams " & ex.Message, False, -1, True, "", Nothing)
            ' Exceptions, such as a row with too few tokens, are reported through smgs with a
            ' prefix. The partially filled collection is still returned.
            smgs = "String2ApParams " & ex.Message
        End Try

        Return res
    End Function

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim factoryName As String = "AccumulateMultipleAttributes"
            Dim factory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New AHGPFunctionFactory() 'the class that creates an instance of our tool
            ' The factory resolves the tool by this name, so it must match the name registered in
            ' AHGPFunctionFactory and the Name property.
            Return factory.GetFunctionName(factoryName) 'It must match the name of a GPFunctionName extension of the Factory class 
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer


        ' Returning Nothing leaves the output's rendering to the geoprocessing framework's
        ' default.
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

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed

        ' No license check is made; the tool always reports itself as licensed.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            'return the CLSID for the OLE dialog - if there is no dialog, return 0
            'This is used if you wish to implement a full OLE dialog for a geoprocessing dialog
            ' See the SDK content for a CustomExpressionFunction sample showing how to
            'implement this.
            Return Nothing
        End Get
    End Property

#End Region

#Region "Local Functions"
    'Remove the ArcShyd determining smarts from Validate and Apply to UpdateParameters and UpdateMessages
    'otherwise, for every if statement, you need code in validate to add a parameter message 
    'along with the associated code to add a parameter error. since updatemessages is fired after validate
    'you don't have to add code for both types of messages.

    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                       ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                       ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' The fetched message is discarded, and the attribute table's validation message is
            ' then replaced with empty text, which clears whatever InternalValidate reported for
            ' the value table.
            Messages.GetMessage(Me.m_attributesIndex)
            Messages.ReplaceMessage(Me.m_attributesIndex, "")

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                     ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim parameter0 As IGPParameter
            Dim parameter01 As IGPParameter
            Dim gpvaluefrom As IGPValue
            Dim gpvalueTo As IGPValue

            Dim i As Integer

            ' Here  We will update the value table
            ' when it is created first time or
            ' when TraceLayer changes its value 
            ' fields where  TraceLayer field is empty 
            ' We assume that fields up the order correspond
            ' to the primary levels of priority
            If (Me.m_iInitTool <> 0) Then
                ' Initialize layer parameters
                ' We assume that layer parameters are first three parameters 

                Me.m_iInitTool = 0
                ' On the first call the tool becomes initialised, and ParameterInfo is rebuilt
                ' with the configured default layers. Each parameter value that is still empty in
                ' the dialog then receives the default text of the matching rebuilt parameter.
                Me.m_parameters = ParameterInfo
                If Not Me.m_parameters Is Nothing Then
                    ' Assumes paramvalues has at least as many elements as the rebuilt
                    ' definitions; both come from the same five-parameter layout.
                    For i = 0 To Me.m_parameters.Count - 1
                        Dim parameter3 As IGPParameter3 = paramvalues.Element(i)
                        Dim gpValuevaluetable As IGPValue = m_gpUtilities.UnpackGPValue(parameter3)
                        ' Values the user has already entered are kept and never overwritten by
                        ' configuration defaults.
                        If gpValuevaluetable.GetAsText() <> "" Then
                            Continue For
                        End If
                        parameter0 = Me.m_parameters.Element(i)

                        gpvaluefrom = m_gpUtilities.UnpackGPValue(parameter0)
                        gpValuevaluetable.SetAsText(gpvaluefrom.GetAsText())
                        m_gpUtilities.PackGPValue(gpValuevaluetable, parameter3)
                    Next i
                End If

            End If
            ' From here on m_parameters holds the dialog's own values, and Validate's
            ' InternalValidate compares against them.
            Me.m_parameters = paramvalues

            Dim sLayerTemp As String = ""
            parameter0 = paramvalues.Element(Me.m_sourcelayerIndex)
            gpvaluefrom = m_gpUtilities.UnpackGPValue(parameter0)
            If Not gpvaluefrom.IsEmpty() Then sLayerTemp = gpvaluefrom.GetAsText()
            ' The field lists are rebuilt only when the source layer text differs from the last
            ' one seen, so repeated validations with the same layer leave the domains untouched.
            If m_sourcelayerPrevious <> sLayerTemp Then
                m_sourcelayerPrevious = sLayerTemp

                'Only update this value if the coded value domain and recreate weighted average field

                gpvalueTo = DirectCast(gpvaluefrom, ESRI.ArcGIS.esriSystem.IClone).Clone()
                ' The source layer's table description is decoded from a clone of its value to
                ' read its field list.
                Dim svdomain As ESRI.ArcGIS.Geodatabase.IDETable = m_gpUtilities.DecodeDETable(gpvalueTo)
                ' Create a new coded value domain for useable for derived layers only

                Dim paramv As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(m_attributesIndex)
                Dim paramEdit As ESRI.ArcGIS.Geoprocessing.IGPParameterEdit3 = paramv



                Dim field As ESRI.ArcGIS.Geodatabase.IField
                Dim j As Integer

                Dim domain As ESRI.ArcGIS.Geodatabase.IGPCodedValueDomain = New ESRI.ArcGIS.Geoprocessing.GPCodedValueDomainClass

                For j = 0 To svdomain.Fields.FieldCount - 1
                    field = svdomain.Fields.Field(j)

                    ' Only Integer and Double fields are offered; SmallInteger, Single and
                    ' non-numeric fields are left out of the lists.
                    If field.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger Or _
                        field.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble Then

                        ' The field name serves as both the code and the displayed value, so the
                        ' value table stores plain field names that Execute and String2ApParams
                        ' read directly.
                        domain.AddStringCode(field.Name, field.Name)

                    End If

                Next j

                ' Load composite domain

                Dim fieldDomain As IGPCompositeDomain
                ' The composite domain set in ParameterInfo is reused. Slots 1, 3 and 4 (source,
                ' target and weight columns) get the same numeric field list, while slot 0 and the
                ' operator slot 2 stay as they were.
                fieldDomain = paramv.Domain

                ' Replace all domains but domain for lmParameter
                fieldDomain.ReplaceDomain(1, domain)
                fieldDomain.ReplaceDomain(3, domain)
                fieldDomain.ReplaceDomain(4, domain)
                ' The modified domain is assigned back through the edit interface so the value
                ' table's drop-down lists show the new field names.
                paramEdit.Domain = fieldDomain

            End If

            parameter0 = paramvalues.Element(Me.m_sourcelayerIndex)
            gpvaluefrom = m_gpUtilities.UnpackGPValue(parameter0)
            ' Unlike the domain rebuild, the output schema is refreshed on every call while a
            ' source layer is set, not only when it changes.
            If Not gpvaluefrom.IsEmpty() Then


                'Explicitly create the derived output schema! - new
                gpvalueTo = DirectCast(gpvaluefrom, ESRI.ArcGIS.esriSystem.IClone).Clone()
                Dim svdomain As ESRI.ArcGIS.Geodatabase.IDETable = m_gpUtilities.DecodeDETable(gpvalueTo)

                ' Convert gpvalue to dtable
                ' Pass input field to the output field if it's not a start field
                parameter01 = paramvalues.Element(Me.m_targetoutputIndex)
                ' Copies the source layer's schema into the derived output parameter, consistent
                ' with Execute writing the targets into the source layer.
                ApConfigGP.UpdateOutputDETableWithInput(parameter0, parameter01)

            End If

        Catch ex As Exception

            ' Errors are only logged, so validation continues with whatever parameter state was
            ' reached.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

#End Region

#Region " Local Functions "
    ''' <summary>
    ''' Returns 0 when the trace feature class takes part in a relationship class, in either role,
    ''' whose origin or destination has the source's alias name, and -1 otherwise. An exception is
    ''' swallowed and also yields -1, leaving exmessage unchanged.
    ''' </summary>
    Private Function CheckRelatedLayer(ByRef pFCTrace As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                       ByRef pFCSource As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                       ByRef exmessage As String) As Integer
        Dim res As Integer = -1
        Try
            Dim pDsource As IDataset = pFCSource
            Dim pDT As IDataset = pFCTrace
            ' Workspaces are compared by path string. Two classes in different workspaces are
            ' rejected with a message before any relationship classes are read.
            If (pDsource.Workspace.PathName <> pDT.Workspace.PathName) Then
                exmessage = pFCTrace.AliasName + " and " + pFCSource.AliasName + " must belong to the same workspace."
                Return res
            End If

            Dim relClasses As IEnumRelationshipClass
            relClasses = pFCTrace.RelationshipClasses(esriRelRole.esriRelRoleAny)

            Dim relClass As IRelationshipClass

            relClass = relClasses.Next
            Do While Not relClass Is Nothing
                ' Matching is by alias name only, so any class with the same alias as the source
                ' counts as related.
                If relClass.OriginClass.AliasName = pFCSource.AliasName Then
                    res = 0
                    Return res
                End If
                If relClass.DestinationClass.AliasName = pFCSource.AliasName Then
                    res = 0
                    Return res
                End If
                relClass = relClasses.Next()
            Loop
        Catch ex As Exception
        End Try
        Return res
    End Function


#End Region

End Class
