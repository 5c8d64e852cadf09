' Defines a geoprocessing tool that fills numeric subbasin attribute fields from raster grids.
' ParameterInfo reads the configuration to decide which grids to ask for. These are the common
' parameter fields plus the fields of every loss and transform method marked current, giving one
' optional raster parameter per field, placed between the required subbasin input and the derived
' output. It also records, in instance fields, each parameter's position, each grid's target field
' and statistic method, and the set of output fields; UpdateParameters, Execute and
' SubbasinParamsWk read these later, so ParameterInfo must run first, and Validate makes sure it
' has. Execute resolves the chosen layers and passes them to SubbasinParamsWk, which computes
' statistics for each grid per subbasin, joins them by HydroID and writes the chosen statistic
' into each subbasin feature.
Option Strict Off
Option Explicit On

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Xml
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geometry

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display

Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' One instance carries the configuration-derived parameter layout between ParameterInfo, Validate,
''' UpdateParameters and Execute, so these members depend on being called on the same object.
''' </summary>
Public Class GPSubbasinParametersFromRaster
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    Private m_geoProcessor As Geoprocessing.GeoProcessor = New Geoprocessing.GeoProcessor

    ''' <summary>
    ''' Created lazily in ParameterInfo only; Validate, UpdateParameters and Execute use it without
    ''' creating it, so they rely on ParameterInfo having run on this instance.
    ''' </summary>
    Dim m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities2
    ''' <summary>
    ''' The parameter list that InternalValidate checks values against; Validate fills it from
    ''' ParameterInfo on first use, and UpdateParameters replaces it with the values it is given.
    ''' </summary>
    Dim m_parameters As esriSystem.IArray
    Private m_metaDataFile As String = "SubbasinParametersFromRaster_geohms.xml"

    ' Help
    Private m_helpContextID As Long = 60030018
    ''' <summary>
    ''' Set only when no program manager is found in the map and the configuration is loaded from
    ''' the application folder.
    ''' </summary>
    Private m_geohmsConfigFileName As String
    ''' <summary>
    ''' An empty name means no map context; otherwise it names the map element that layer lookups
    ''' are scoped to.
    ''' </summary>
    Private m_mapElementName As String

    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Node name returned by LoadXml, or the value passed to GetProgMgrInMap, and handed to every
    ''' later layer lookup.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Position of the required subbasin input, always 0; raster parameter positions are stored as
    ''' offsets from it.
    ''' </summary>
    Private m_subbasinIndex As Integer
    ''' <summary>
    ''' Position of the derived output, one past the last raster parameter, so it moves whenever the
    ''' configured field count changes.
    ''' </summary>
    Private m_outputIndex As Integer

    Private m_utilsGen As New ApUtilsGen

    Private m_hmsFunctions As New HMSFunctions
    Private m_paramApFields As ApFields
    Private m_lossParamApFields As ApFields
    Private m_transformParamApFields As ApFields
    ''' <summary>
    ''' Maps each grid's APLAYER tag to the field tag it fills. Its keys drive the loop in
    ''' SubbasinParamsWk, and a second field naming the same APLAYER is not added, so each grid
    ''' fills exactly one field.
    ''' </summary>
    Private m_paramGridTags As Hashtable
    ''' <summary>
    ''' Maps each APLAYER tag to its COMPMETHOD text, which becomes the suffix of the joined
    ''' statistic column name read in SubbasinParamsWk.
    ''' </summary>
    Private m_paramCompMethods As Hashtable
    ''' <summary>
    ''' Maps each field tag to the parameter position of its raster input; Execute looks up the
    ''' parameter values through it.
    ''' </summary>
    Private m_paramIndices As Hashtable

    ''' <summary>
    ''' One double field per distinct tag across all three groups; it is added as optional to the
    ''' subbasin layer description in UpdateParameters and Execute.
    ''' </summary>
    Private m_apFieldsSubbasin As New ApFields

#Region "IGPFunction2 Members"
    ''' <summary>
    ''' FullName passes the same literal to the function factory, so the two strings must change
    ''' together.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "SubbasinParametersFromRaster"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Subbasin Parameters From Raster"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim functionFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory = New GPFunctionFactoryGeoHMS
            Return functionFactory.GetFunctionName("SubbasinParametersFromRaster")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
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
    ''' Always reports the tool as available, with no license check.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the whole parameter array on every call, in this order: position 0 is the subbasin
    ''' features, then one optional raster per configured field (common, then loss, then transform),
    ''' then the derived output. As a side effect it rebuilds the lookup tables and extends the
    ''' output field set that the other members rely on.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Dim nodeCommon As XmlNode
            Dim nodeLossMethods As XmlNode
            Dim nodeLossMethod As XmlNode
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                End If

                ' Reuses the program manager attached to the current map when one exists.
                ' Otherwise the configuration is loaded from BrinoDor.xml in the application
                ' folder, and the empty map element name marks that no map context is available.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "BrinoDor.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_geohmsConfigFileName = ApConfig.AppPath & "BrinoDor.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_geohmsConfigFileName)

                    m_mapElementName = ""
                Else
                    m_mapElementName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                ' The lookups above run on every call, so the layout always reflects the
                ' configuration currently attached to the map.
                Dim paramArrays As esriSystem.IArray = New Esri.ArcGIS.esriSystem.Array
                Dim inSubbasinFeatures As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter

                Dim outSubbasinFeatures As IGPParameterEdit3 = New ESRI.ArcGIS.Geoprocessing.GPParameter
                Dim varName As String = ""

                Dim apLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, "Subbasin", varName, True, ApLayer.ApLayerType.ApTypePolygon, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNothing, ApLayer.ApHas.ApHasNothing, Nothing)
                inSubbasinFeatures = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_subbasin_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                paramArrays.Add(inSubbasinFeatures)
                m_subbasinIndex = 0

                ' Common fields come from the CommonParams node; when it is absent,
                ' m_paramApFields stays Nothing and is replaced by an empty set further down.
                nodeCommon = m_apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "SubbasinParams", "CommonParams/ApFields[@TagName='ApFields']", "", "")
                If Not nodeCommon Is Nothing Then
                    m_paramApFields = m_apProgMgr.GetApFields(nodeCommon)
                End If

                nodeLossMethods = m_apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "SubbasinParams", "LossMethods", "", "")
                If Not nodeLossMethods Is Nothing Then
                    ' Only child nodes whose Current attribute is exactly "True" contribute. When
                    ' several loss methods are current, their fields are merged and the first
                    ' field with a given tag wins.
                    For nodeIndex As Integer = 0 To nodeLossMethods.ChildNodes.Count - 1
                        nodeLossMethod = nodeLossMethods.ChildNodes.Item(nodeIndex)
                        ' Non-element children such as comments have no attribute collection,
                        ' hence the Nothing check before reading Current.
                        If nodeLossMethod.Attributes IsNot Nothing AndAlso nodeLossMethod.Attributes.GetNamedItem("Current") IsNot Nothing AndAlso nodeLossMethod.Attributes.GetNamedItem("Current").InnerXml() = "True" Then
                            Dim paramApFields As ApFields
                            Dim nodeApfields As XmlNode = nodeLossMethod.SelectSingleNode("ApFields[@TagName='ApFields']")
                            If Not nodeApfields Is Nothing Then
                                paramApFields = m_apProgMgr.GetApFields(nodeApfields)
                                ' The merged set persists across calls, so on a later call fields
                                ' are merged into the existing set; the tag check keeps repeated
                                ' calls from adding duplicates.
                                If m_lossParamApFields Is Nothing Then
                                    m_lossParamApFields = paramApFields
                                Else
                                    For Each apFieldTmp As ApField In paramApFields.Values
                                        If m_lossParamApFields.GetApFieldByTagName(apFieldTmp.TagName) Is Nothing Then
                                            m_lossParamApFields.Add(apFieldTmp, apFieldTmp.TagName)
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If

                ' Transform methods follow the same rules as loss methods: only current ones,
                ' merged by tag, first occurrence wins.
                Dim nodeTransformMethods As XmlNode = m_apProgMgr.GetFunctionParamNode(HMSConfig.HMSConfigNodeName, "SubbasinParams", "TransformMethods", "", "")
                If Not nodeTransformMethods Is Nothing Then
                    For nodeIndex As Integer = 0 To nodeTransformMethods.ChildNodes.Count - 1
                        Dim nodeTransformMethod As XmlNode = nodeTransformMethods.ChildNodes.Item(nodeIndex)
                        If nodeTransformMethod.Attributes IsNot Nothing AndAlso nodeTransformMethod.Attributes.GetNamedItem("Current") IsNot Nothing AndAlso nodeTransformMethod.Attributes.GetNamedItem("Current").InnerXml() = "True" Then
                            Dim paramApFields As ApFields
                            Dim nodeApfields As XmlNode = nodeTransformMethod.SelectSingleNode("ApFields[@TagName='ApFields']")
                            If Not nodeApfields Is Nothing Then
                                paramApFields = m_apProgMgr.GetApFields(nodeApfields)
                                If m_transformParamApFields Is Nothing Then
                                    m_transformParamApFields = paramApFields
                                Else
                                    For Each apFieldTmp As ApField In paramApFields.Values
                                        If m_transformParamApFields.GetApFieldByTagName(apFieldTmp.TagName) Is Nothing Then
                                            m_transformParamApFields.Add(apFieldTmp, apFieldTmp.TagName)
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If
                ' When none of the three groups is configured, the array holds the subbasin input
                ' plus a string parameter carrying the error text, so the dialog shows the problem
                ' instead of raster inputs. The lookup tables are not rebuilt in this case.
                If m_paramApFields Is Nothing And m_lossParamApFields Is Nothing And m_transformParamApFields Is Nothing Then
                    inSubbasinFeatures = ApConfigGP.GetGPParameterString("", "parameter", "SubbasinParams node under ApFunctions not defined correctly!", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                    paramArrays.Add(inSubbasinFeatures)
                    Return paramArrays
                End If
                Dim apLayers As New ApLayers
                Dim inParamGrid As IGPParameterEdit3
                Dim index As Integer = 0
                Dim paramGrid As ApField
                ' The tables are recreated on each call so entries from an earlier layout cannot
                ' survive into the new one.
                m_paramGridTags = New Hashtable
                m_paramCompMethods = New Hashtable
                m_paramIndices = New Hashtable

                If m_paramApFields Is Nothing Then m_paramApFields = New ApFields
                ' The index keeps counting across all three groups, so names and positions stay
                ' unique. For example, 2 common, 1 loss and 1 transform field give
                ' in_param_raster_1 to in_param_raster_4 at positions 1 to 4.
                For Each paramGrid In m_paramApFields.Values
                    index = index + 1
                    Dim apLayerName As String
                    With paramGrid
                        ' The additional-params text is split on ";" between entries and "="
                        ' between key and value. APLAYER names the grid's layer tag and COMPMETHOD
                        ' names the statistic, and a missing key yields an empty string.
                        Dim dColect As dCollection = .GetAdditionalParams("", ";", "=", False)
                        apLayerName = dColect.GetValueString("APLAYER", "")

                        apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, apLayerName, varName, True, ApLayer.ApLayerType.ApTypePolygon, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNothing, ApLayer.ApHas.ApHasNothing, Nothing)
                        inParamGrid = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_param_raster_" & index, esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                        ' Each raster parameter starts without a value, so no grid is preselected
                        ' and an unset one is skipped in Execute.
                        inParamGrid.Value = Nothing
                        paramArrays.Add(inParamGrid)
                        ' A repeated tag still gets its own parameter, but lookups through
                        ' m_paramIndices resolve to the first position recorded for that tag.
                        If Not m_paramIndices.ContainsKey(.TagName) Then m_paramIndices.Add(.TagName, m_subbasinIndex + index)
                        If Not m_paramGridTags.ContainsKey(apLayerName) Then m_paramGridTags.Add(apLayerName, .TagName)
                        If Not m_paramCompMethods.ContainsKey(apLayerName) Then
                            m_paramCompMethods.Add(apLayerName, dColect.GetValueString("COMPMETHOD", ""))
                        End If

                        ' Each field tag becomes an optional double field on the subbasin layer;
                        ' the tag check skips a field already added by an earlier group or an
                        ' earlier call.
                        Dim apFieldSubbasin As ApField = m_apFieldsSubbasin.Create(.TagName, ApField.ApFieldMustExist.AP_OPT, esriFieldType.esriFieldTypeDouble, Nothing, Nothing, 0, 2, Nothing, 1)
                        If m_apFieldsSubbasin.GetApFieldByTagName(apFieldSubbasin.TagName) Is Nothing Then
                            m_apFieldsSubbasin.Add(apFieldSubbasin, apFieldSubbasin.TagName)
                        End If
                    End With
                Next

                If Not m_lossParamApFields Is Nothing Then
                    ' Same steps as the common fields, with the index continuing from where the
                    ' common group stopped.
                    For Each paramGrid In m_lossParamApFields.Values
                        index = index + 1
                        Dim apLayerName As String
                        With paramGrid
                            Dim dColect As dCollection = .GetAdditionalParams("", ";", "=", False)
                            apLayerName = dColect.GetValueString("APLAYER", "")

                            apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, apLayerName, varName, True, ApLayer.ApLayerType.ApTypePolygon, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNothing, ApLayer.ApHas.ApHasNothing, Nothing)
                            inParamGrid = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_param_raster_" & index, esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                            inParamGrid.Value = Nothing
                            paramArrays.Add(inParamGrid)
                            If Not m_paramIndices.ContainsKey(.TagName) Then m_paramIndices.Add(.TagName, m_subbasinIndex + index)
                            If Not m_paramGridTags.ContainsKey(apLayerName) Then m_paramGridTags.Add(apLayerName, .TagName)
                            If Not m_paramCompMethods.ContainsKey(apLayerName) Then
                                m_paramCompMethods.Add(apLayerName, dColect.GetValueString("COMPMETHOD", ""))
                            End If

                            Dim apFieldSubbasin As ApField = m_apFieldsSubbasin.Create(.TagName, ApField.ApFieldMustExist.AP_OPT, esriFieldType.esriFieldTypeDouble)
                            If m_apFieldsSubbasin.GetApFieldByTagName(apFieldSubbasin.TagName) Is Nothing Then
                                m_apFieldsSubbasin.Add(apFieldSubbasin, apFieldSubbasin.TagName)
                            End If
                        End With
                    Next
                End If
                If Not m_transformParamApFields Is Nothing Then
                    ' Same steps again for transform fields, continuing the shared index.
                    For Each paramGrid In m_transformParamApFields.Values
                        index = index + 1
                        Dim apLayerName As String
                        With paramGrid
                            Dim dColect As dCollection = .GetAdditionalParams("", ";", "=", False)
                            apLayerName = dColect.GetValueString("APLAYER", "")

                            apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, apLayerName, varName, True, ApLayer.ApLayerType.ApTypePolygon, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNothing, ApLayer.ApHas.ApHasNothing, Nothing)
                            inParamGrid = ApConfigGP.GetGPParameterFromApLayer("", apLayer, "in_param_raster_" & index, esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                            inParamGrid.Value = Nothing
                            paramArrays.Add(inParamGrid)
                            If Not m_paramIndices.ContainsKey(.TagName) Then m_paramIndices.Add(.TagName, m_subbasinIndex + index)
                            If Not m_paramGridTags.ContainsKey(apLayerName) Then m_paramGridTags.Add(apLayerName, .TagName)
                            If Not m_paramCompMethods.ContainsKey(apLayerName) Then
                                m_paramCompMethods.Add(apLayerName, dColect.GetValueString("COMPMETHOD", ""))
                            End If

                            Dim apFieldSubbasin As ApField = m_apFieldsSubbasin.Create(.TagName, ApField.ApFieldMustExist.AP_OPT, esriFieldType.esriFieldTypeDouble)
                            If m_apFieldsSubbasin.GetApFieldByTagName(apFieldSubbasin.TagName) Is Nothing Then
                                m_apFieldsSubbasin.Add(apFieldSubbasin, apFieldSubbasin.TagName)
                            End If
                        End With
                    Next
                End If

                ' The output comes after every raster parameter, and its schema is derived from
                ' the input in UpdateParameters.
                outSubbasinFeatures = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_subbasin_features", "Output Subbasin Features")
                paramArrays.Add(outSubbasinFeatures)
                ' With 4 raster parameters index ends at 4, so the output sits at 5. With no
                ' raster fields index stays 0 and the output sits at 1.
                m_outputIndex = 1 + index

                Return paramArrays

            Catch ex As Exception
                ' Any failure is logged and turned into a one-parameter array whose string value
                ' is the exception message, so the dialog still opens and shows it.
                ApConfig.Write2Log(ex.ToString(), False, -1, True, "")
                Dim errArrays As esriSystem.IArray = New ESRI.ArcGIS.esriSystem.Array
                errArrays.Add(ApConfigGP.GetGPParameterString("", "parameter", ex.Message, esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired))
                Return errArrays
            Finally
                ' Runs on every exit, including the early return for a missing configuration,
                ' releasing the XML node references and forcing a collection.
                nodeCommon = Nothing
                nodeLossMethods = Nothing
                nodeLossMethod = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Makes sure ParameterInfo has run, which also fills the lookup tables, before anything reads
    ''' parameter positions. UpdateParameters runs first so the derived output reflects the current
    ''' input before InternalValidate checks it.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As Geoprocessing.IGPEnvironmentManager) As Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        '.NET is used to define parameters but validate is still handled by the object model.
        'The validate function contains the logic to cross-validate parameters and update derived output parameters
        ' ArcMap will call the Validate and UpdateParameters methods in sequence automatically and try to use them to
        ' populate default values for derived parameters - if IGPParameters have been renamed, a run-time error will occur.
        Try
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            ' First let geoprocessor do basic validation. This will check that the correct number and type
            ' of parameters are specified.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            ' After UpdateParameters, m_parameters is the same array as paramvalues, so validation
            ' compares the values against themselves as the parameter definitions.
            Dim pMessages As Geodatabase.IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pMessages)

            Return pMessages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "")
            ' A failure produces a message set containing a single error with code 2 and the
            ' exception text.
            Dim errMessages As Geodatabase.IGPMessages = New Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a description of the Subbasin layer that lists the configured output fields. The
    ''' input parameter is enriched with those fields only when it has a value, while the output is
    ''' always derived from the input.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As esriSystem.IArray, ByVal pEnvMgr As Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        Try
            Dim apLayer As ApLayer
            Dim apFieldSubbasin As ApField
            Dim apFieldsSubbasin As ApFields
            Dim apLayerSubbasin As ApLayer
            Dim apLayers As ApLayers
            m_parameters = paramvalues
            apLayers = New ApLayers

            apLayerSubbasin = apLayers.Create("Subbasin", True)
            apFieldsSubbasin = apLayerSubbasin.Fields
            For Each apFieldSubbasin In m_apFieldsSubbasin.Values
                ' Forcing every configured field to optional means a subbasin layer that lacks
                ' them still passes validation.
                apFieldSubbasin.MustExist = ApField.ApFieldMustExist.AP_OPT
                apFieldsSubbasin.Add(apFieldSubbasin, apFieldSubbasin.TagName)
            Next
            apLayers.Add(apLayerSubbasin, apLayerSubbasin.TagName)

            Dim inSubbasinFeatures As IGPParameter = paramvalues.Element(m_subbasinIndex)
            Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(inSubbasinFeatures)
            If Not gpValue.IsEmpty Then
                ' The layer is resolved through the configuration by its Subbasin tag, not from
                ' the parameter value.
                apLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_mapElementName, apLayerSubbasin.TagName, "", True, ApLayer.ApLayerType.ApTypePolygon, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApHasNothing, ApLayer.ApHas.ApHasNothing, Nothing)
                ApConfigGP.UpdateGPParameterWithFields(inSubbasinFeatures, apLayerSubbasin, apLayer)
            End If
            'UpdateParameters will need to update the output parameter domains, e.g. add fields to list if new rows/columns are added.
            Dim outSubbasinFeatures As IGPParameter = paramvalues.Element(m_outputIndex)
            ' Relies on m_outputIndex from ParameterInfo; if the parameter layout changes, both
            ' positions must stay in step.
            ApConfigGP.UpdateOutputDETableWithInput(inSubbasinFeatures, outSubbasinFeatures)

        Catch ex As Exception
            ' Errors are only logged; nothing is reported to the dialog.
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds no messages of its own, so the messages from InternalValidate reach the caller as they
    ''' are.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As esriSystem.IArray, ByVal pEnvMgr As Geoprocessing.IGPEnvironmentManager, ByVal Messages As Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            Dim message As IGPMessage
            message = Messages

            If message.IsError Then Return

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the program manager the same way ParameterInfo does and builds layer descriptions
    ''' keyed by tag, each paired with its parameter value. It then resolves them to real layers and
    ''' runs SubbasinParamsWk. Parameter positions come from m_paramIndices, filled by
    ''' ParameterInfo.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As esriSystem.IArray, ByVal trackcancel As esriSystem.ITrackCancel, ByVal envMgr As Geoprocessing.IGPEnvironmentManager, ByVal message As Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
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

            ' Maps each layer tag to the GP value chosen for it; GetApLayersByGPValueCollection
            ' pairs every description in apLayers with its value through this table.
            Dim hashTable As New Hashtable
            Dim apLayers, resultApLayers As ApLayers
            apLayers = New ApLayers
            Dim inSubbasinFeatures As IGPParameter = paramvalues.Element(m_subbasinIndex)
            Dim subbasinGpValue As IGPValue = m_gpUtilities.UnpackGPValue(inSubbasinFeatures)
            Dim apLayer As ApLayer = apLayers.Create("Subbasin", True)
            Dim apFields As ApFields = apLayer.Fields
            ' HYDROID is required because SubbasinParamsWk uses it both as the zone field and as
            ' the join key; the configured output fields stay optional.
            Dim apField As ApField = apFields.Create("HYDROID", ApField.ApFieldMustExist.AP_YES)
            apFields.Add(apField, apField.TagName)

            For Each apFieldSubbasin As ApField In m_apFieldsSubbasin.Values
                apFieldSubbasin.MustExist = ApField.ApFieldMustExist.AP_OPT
                apFields.Add(apFieldSubbasin, apFieldSubbasin.TagName)
            Next
            apLayers.Add(apLayer, apLayer.TagName)
            hashTable.Add(apLayer.TagName, subbasinGpValue)

            'Parameters
            For Each paramGrid As ApField In m_paramApFields.Values
                ' Converts a field tag back to its raster parameter position; a tag missing from
                ' the table would break the Element lookup.
                Dim paramIndex As Integer = m_paramIndices(paramGrid.TagName)
                Dim inParam As IGPParameter = paramvalues.Element(paramIndex)
                Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(inParam)
                ' An empty raster adds no layer description, so SubbasinParamsWk finds no layer
                ' for that tag and leaves its field unchanged.
                If gpValue.IsEmpty Then
                Else
                    With paramGrid
                        Dim dColect As dCollection = .GetAdditionalParams("", ";", "=", False)
                        apLayer = apLayers.Create(dColect.GetValueString("APLAYER", ""), True)
                        ' When several parameters name the same layer tag, only the first
                        ' non-empty one is used.
                        If Not hashTable.ContainsKey(apLayer.TagName) Then
                            apLayers.Add(apLayer, apLayer.TagName)
                            hashTable.Add(apLayer.TagName, gpValue)
                        End If
                    End With
                End If
            Next
            'Loss methods Parameters
            If Not m_lossParamApFields Is Nothing Then
                ' Loss-method rasters go through the same lookup, skip-if-empty and first-wins
                ' steps as the common rasters.
                For Each paramGrid As ApField In m_lossParamApFields.Values
                    Dim paramIndex As Integer = m_paramIndices(paramGrid.TagName)
                    Dim inParam As IGPParameter = paramvalues.Element(paramIndex)
                    Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(inParam)
                    If gpValue.IsEmpty Then
                    Else
                        With paramGrid
                            Dim dColect As dCollection = .GetAdditionalParams("", ";", "=", False)
                            apLayer = apLayers.Create(dColect.GetValueString("APLAYER", ""), True)
                            If Not hashTable.ContainsKey(apLayer.TagName) Then
                                apLayers.Add(apLayer, apLayer.TagName)
                                hashTable.Add(apLayer.TagName, gpValue)
                            End If
                        End With
                    End If

                Next
            End If
            'Transform methods Parameters
            If Not m_transformParamApFields Is Nothing Then
                ' Transform-method rasters follow the same steps.
                For Each paramGrid As ApField In m_transformParamApFields.Values
                    Dim paramIndex As Integer = m_paramIndices(paramGrid.TagName)
                    Dim inParam As IGPParameter = paramvalues.Element(paramIndex)
                    Dim gpValue As IGPValue = m_gpUtilities.UnpackGPValue(inParam)
                    If gpValue.IsEmpty Then
                    Else
                        With paramGrid
                            Dim dColect As dCollection = .GetAdditionalParams("", ";", "=", False)
                            apLayer = apLayers.Create(dColect.GetValueString("APLAYER", ""), True)
                            If Not hashTable.ContainsKey(apLayer.TagName) Then
                                apLayers.Add(apLayer, apLayer.TagName)
                                hashTable.Add(apLayer.TagName, gpValue)
                            End If
                        End With
                    End If
                Next
            End If

            Dim exMessage As String = ""
            ' Resolution errors come back through exMessage and are reported before any feature is
            ' edited.
            resultApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_mapElementName, apLayers, hashTable, exMessage, Nothing, "")
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Return
            End If
            ' The worker's return text is not used; success depends only on exMessage being empty.
            ' A cancel also sets exMessage, so it is reported as an error.
            SubbasinParamsWk(resultApLayers, ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "")
            message.AddError(2, ex.ToString)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' For each grid tag in m_paramGridTags, it builds a statistics table zoned on the subbasin
    ''' HydroID field, joins it to the subbasin layer, copies the chosen statistic into the target
    ''' field of each feature, then removes the join before the next grid. It returns a status text,
    ''' and failures are also placed in exMessage for the caller.
    ''' </summary>
    Private Function SubbasinParamsWk(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As esriSystem.ITrackCancel, ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String) As String
        Dim inFeatureClass As IFeatureClass
        Dim pTable As ITable
        Dim pGPUtilities As IGPUtilities2
        Dim value As String
        Dim progBar As IStepProgressor
        Dim cursshed As ICursor

        Try
            Dim apLayerSubbasin As ApLayer = apLayers.GetApLayerByTagName("Subbasin")
            Dim subbasinLayer As IFeatureLayer = apLayerSubbasin.pLayer
            inFeatureClass = subbasinLayer.FeatureClass
            Dim apFieldsSubbasin As ApFields = apLayerSubbasin.Fields
            ' Resolves field positions against the actual feature class so apField.index is valid
            ' when values are written below.
            apFieldsSubbasin.UpdateFieldsIndex(inFeatureClass)
            Dim apFieldHydroIDSubbasin As ApField
            apFieldHydroIDSubbasin = apFieldsSubbasin.GetApFieldByTagName("HYDROID")

            ' The statistics tables are written to this temporary raster workspace.
            Dim tmpGDB As String = RasterHelper.GetTempRasterWorkspace("")
            pGPUtilities = New Geoprocessing.GPUtilitiesClass

            '' Create Zonal Statistics
            If Not trackcancel Is Nothing Then
                ' One progress step per grid tag, counting skipped grids too, so the bar always
                ' reaches MaxRange.
                progBar = trackcancel
                progBar.MinRange = 0
                progBar.MaxRange = m_paramGridTags.Count
                progBar.StepValue = 1
                progBar.Message = "Computing subbasin parameters.."
                progBar.Position = 0
                progBar.Show()
            End If

            ' Keys include grids whose parameter was left empty; the checks below skip them
            ' because no layer was resolved for their tag.
            For Each value In m_paramGridTags.Keys
                Dim cntFeat As Long = 0
                ' A fresh temp base name gives each raster a distinct table name in the temp workspace.
                Dim outTableName As String = RasterHelper.GetTempBaseName()
                outTableName = tmpGDB & "\" & outTableName
                Dim apLayer As ApLayer = apLayers.GetApLayerByTagName(value)
                If Not apLayer Is Nothing Then
                    If Not apLayer.pLayer Is Nothing Then
                        ' The grid path is plain concatenation: for example, location C:\data\
                        ' with dataset grids and name cn gives C:\data\grids\cn.
                        Dim inGridName As String = apLayer.TargetLocation & apLayer.TargetDataset & "\" & apLayer.Name
                        messages.AddMessage("Computing Zonal Statistics for " & inGridName)
                        ' The HydroID field name is passed as the zone field, so each row of the
                        ' output table belongs to one subbasin.
                        pTable = RasterHelper.ZonalStatsAsTableGP(inFeatureClass, apFieldHydroIDSubbasin.Name, inGridName, outTableName, exMessage, False)

                        If exMessage <> "" Then
                            SubbasinParamsWk = exMessage
                            Exit Function
                        End If


                        Dim inDataset As IDataset = pTable
                        Dim subbasinFlayer As IGeoFeatureLayer = subbasinLayer
                        ' Both join keys are the HydroID field, so each row of the layer's display
                        ' table carries a subbasin's attributes plus that subbasin's statistic
                        ' columns.
                        GDBHelper.JoinTableToLayer(subbasinFlayer, pTable, apFieldHydroIDSubbasin.Name, apFieldHydroIDSubbasin.Name, exMessage)
                        If exMessage <> "" Then
                            SubbasinParamsWk = exMessage
                            Exit Function
                        End If
                        Dim pDispTable As IDisplayTable = subbasinLayer

                        Dim joinedshedTable As ITable = pDispTable.DisplayTable
                        ' The search walks the joined display table; each row's OID is used below
                        ' to fetch the subbasin feature to write.
                        cursshed = joinedshedTable.Search(Nothing, False)
                        Dim shedRow As IRow = cursshed.NextRow

                        Dim apFieldTagName As String = m_paramGridTags(value)
                        Dim apField As ApField = apFieldsSubbasin.GetApFieldByTagName(apFieldTagName)
                        Dim compMethod As String = m_paramCompMethods(value)
                        messages.AddMessage("Assigning  values to " & apField.Name)
                        ' Edits happen inside an edit session opened per grid and closed once that
                        ' grid's rows are done.
                        pGPUtilities.SetupEditSession(inFeatureClass)
                        Do While Not shedRow Is Nothing
                            ' On cancel it closes the edit session, releases the cursor and
                            ' removes the join before returning, so the layer is not left joined.
                            If Not trackcancel.Continue Then
                                pGPUtilities.CleanupEditSession(False)
                                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursshed)
                                cursshed = Nothing
                                GDBHelper.RemoveAllJoinsLayer(subbasinLayer, exMessage)
                                exMessage = "Operation cancelled by the user!"
                                SubbasinParamsWk = exMessage
                                Exit Function
                            End If
                            Dim inFeature As IFeature = inFeatureClass.GetFeature(shedRow.OID)
                            If Not inDataset Is Nothing Then
                                ' The statistic column is addressed as table browse name, colon,
                                ' COMPMETHOD; for example, browse name tab1 with COMPMETHOD MEAN
                                ' reads column tab1:MEAN.
                                inFeature.Value(apField.index) = shedRow.Value(joinedshedTable.FindField(inDataset.BrowseName & ":" & compMethod))
                                inFeature.Store()
                            End If
                            cntFeat += 1
                            ' Every 5000 rows the edit session is closed and reopened, with
                            ' pending window messages processed and a forced collection between
                            ' batches.
                            If cntFeat = 5000 Then
                                pGPUtilities.CleanupEditSession(False)
                                System.Windows.Forms.Application.DoEvents()
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                                pGPUtilities.SetupEditSession(inFeatureClass)
                                cntFeat = 0
                            End If
                            shedRow = cursshed.NextRow
                        Loop
                        If Not cursshed Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(cursshed)
                            cursshed = Nothing
                        End If
                        pGPUtilities.CleanupEditSession(False)
                        ' Removing the joins before the next grid means each new join starts from
                        ' the bare subbasin layer.
                        GDBHelper.RemoveAllJoinsLayer(subbasinLayer, exMessage)
                    End If
                End If
                If Not progBar Is Nothing Then progBar.Step()
            Next
            If Not progBar Is Nothing Then progBar.Hide()
            ' Closes any edit session still open after the last grid; the cursor is released again
            ' in Finally.
            pGPUtilities.CleanupEditSession(False)
            If Not cursshed Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursshed)
                cursshed = Nothing
            End If
            SubbasinParamsWk = "Subbasin parameters from raster successfully completed!"
        Catch ex As Exception
            ' On an exception the edit session is closed with the other flag value, and the error
            ' text goes into both exMessage and the return value, so Execute reports it.
            pGPUtilities.CleanupEditSession(True)
            exMessage = ex.ToString()
            SubbasinParamsWk = exMessage
        Finally
            ' Runs on every exit, releasing the cursor, processing pending window messages and
            ' forcing a collection.
            If Not cursshed Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(cursshed)
                cursshed = Nothing
            End If
            System.Windows.Forms.Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function

#End Region

#Region "IGPFunction Members"
    ''' <summary>
    ''' The members in this region carry no Implements clause; each forwards to its IGPFunction2
    ''' counterpart and adds no behavior of its own.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As IArray
        Get
            Return ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As UID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As IName
        Get
            Return FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer
        Get
            Return HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Return HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Return IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            Return MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Return Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function
#End Region
End Class
