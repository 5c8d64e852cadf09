' Turns a raw elevation raster and lake polygons into a "level DEM" raster through the ArcGIS
' geoprocessing tool interface. ParameterInfo builds four parameters in a fixed order, and
' Validate and Execute read them back by that position: raw DEM, lakes, output raster, then the
' optional fill elevation field. Default layers come from the ArcHydroTools.xml configuration
' through a program manager, held in m_apProgMgr with its config node and project names. Validate
' and Execute both refill the first two inputs from configured layers when internal validation
' rejects them. Execute then binds the values to tagged layers, computes a sink factor and Z
' factor, and calls ArcHydroOp.LevelDEM. Execute reads m_gpUtilities and m_parameters without
' setting them, so it depends on ParameterInfo and Validate having run first on the same instance.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.ApHydro
Imports System.IO
Imports System.Xml
Imports System.XML.XPath
Imports System.Runtime.Serialization.Formatters.Soap


''' <summary>
''' The three GUIDs are the COM class, interface and event identifiers under which ArcGIS creates
''' this tool.
''' </summary>
<ComClass("e5a25fe4-588b-4e1e-9fbf-13d31b2948d4", "b3c6dc4b-316f-4584-9995-5927d3501e1c", "aea990fa-eebc-4749-8df1-bae035e4dfae")> _
Public Class AHLevelDEM
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

#Region "Object constructor"
    ''' <summary>
    ''' Nothing is set up here; utilities and the program manager are created lazily in
    ''' ParameterInfo.
    ''' </summary>
    Public Sub New()
    End Sub
#End Region

#Region "Properties"
#Region "Name and display name"
    ''' <summary>
    ''' The same "LevelDEM" string is passed to the function factory in FullName, so the two must
    ''' stay in step.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "LevelDEM"
        End Get
    End Property


    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Level DEM"
        End Get
    End Property
#End Region

    ''' <summary>
    ''' A new factory is built on every call and asked for the name registered under "LevelDEM".
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim functionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return functionFactory.GetFunctionName("LevelDEM")
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves every parameter with its default rendering.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    ''' <summary>
    ''' m_helpContextID is declared Long and narrowed to Integer here; 60030020 lies within the
    ''' Integer range, so the conversion succeeds.
    ''' </summary>
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' No license check is made, so the tool is reported as licensed in every environment.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Nothing means the standard geoprocessing dialog is used.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The parameter list is rebuilt from configuration on each read, and the order of the Add
    ''' calls fixes the indices 0 to 3 used elsewhere.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Each GetApLayer call receives this variable, and its final value becomes the default
            ' path of the output parameter.
            Dim outLevelDEM As String
            Try
                ' The utilities object is created once and then shared with Validate and Execute.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilitiesClass
                End If
                ' A program manager already attached to the map is reused; otherwise a new one
                ' loads ArcHydroTools.xml from the application path, and LoadXml yields the config
                ' node name.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name is only refreshed when a map-attached manager exists;
                    ' otherwise m_ahProjName keeps its earlier value.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array

                'create in RawDEM
                Dim apLayer As ApFramework9.ApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", outLevelDEM, True)
                ' Index 0 is the required raw DEM input, prefilled from the configured RawDEM
                ' layer.
                Dim param As IGPParameterEdit = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_rawdem_raster", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(param)

                'create in Lake
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Lake", outLevelDEM, True)
                ' Index 1 is the required lake features input, prefilled from the configured Lake
                ' layer.
                param = ApConfigGPNoAHD.GetGPParameterFromApLayer("", apLayer, "in_lake_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(param)


                'create out Level DEM
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "LevelDEM", outLevelDEM, True)
                ' Index 2 is the output raster, using the path gathered by the GetApLayer calls as
                ' its default value.
                Dim outParam As IGPParameterEdit = ApConfigGPNoAHD.GetGPParameterFromApLayer(outLevelDEM, apLayer, "out_leveldem_raster", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramArray].Add(outParam)

                'create fillelev field
                Dim numericDomain As IGPDomain = ApConfigGPNoAHD.ReturnNumericFieldDomain()
                ' Index 3 is optional, with a numeric field domain and no default value.
                param = ApConfigGPNoAHD.GetGPParameterField(numericDomain, "", "fillelev_field", "Fill Elevation Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                ' This dependency makes the field choices come from whatever is chosen as lake
                ' features.
                param.AddDependency("in_lake_features") ' Dependency on lake features
                [paramArray].Add(param)
                Return [paramArray]
            Catch ex As Exception
                ' Any failure while building parameters is passed on to the caller.
                Throw
            Finally
                ' Garbage collection and pending finalizers are run whether building succeeded or
                ' threw.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

#End Region

#Region "Private Variables"
    Dim m_gpUtilities As ESRI.ArcGIS.Geoprocessing.GPUtilities
    Dim m_paramsIn As ESRI.ArcGIS.esriSystem.IArray


    Dim m_ahGPNameDic As AHGPNameDictionary
    Dim m_parameters As IArray
    Dim m_noDataValue As String
    Dim m_parentApFeatureClass As ApFramework9.ApLayer
    Dim m_hashFileInName As Hashtable
    Dim m_hashFileOutName As Hashtable
    Dim m_parentGPFeatureClass As String
    Dim m_parentApClass As ApFramework9.ApLayer
    Dim m_deleteTemplate As Boolean
    Dim m_drainageArea As String
    Dim m_outputTemplateFile As String
    Dim m_gpMessages As IGPMessages
    ''' <summary>
    ''' This metadata file name is returned by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "LevelDEM_archydro.xml"
    ''' <summary>
    ''' This value is returned by HelpContext after narrowing to Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60030020
    ''' <summary>
    ''' This geoprocessor is only read for its OverwriteOutput setting in Execute.
    ''' </summary>
    Dim m_geoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor2 _
    = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    Dim bUsingMsgTable As Boolean
    ''' <summary>
    ''' Set in ParameterInfo and set again at the start of the main work in Execute.
    ''' </summary>
    Dim m_apProgMgr As ApFramework9.ApProgWorkMgr
    ''' <summary>
    ''' Holds the node name returned by LoadXml and is passed to every configuration lookup.
    ''' </summary>
    Dim m_configNodeName As String
    Dim m_ahProjName As String
    Dim m_ahdName As String
#End Region

#Region "Validate and Update Parameter Information"
    ' Summary:
    '     Internally validates parameters and allows the parameters within a tool to update
    '     their license state, schema, filter, value list, and description information.
    '
    ' Parameters:
    '   paramvalues:
    '     The parameter values for the current tool being validated/updated.
    '
    '   updateValues:
    '     Set of parameter values. Used to update the parameter values returned to
    '     the application.
    '
    '   envMgr:
    '     Current geoprocessor environment.
    ' Returns:
    '     An IGPMessages interface containing tool validation error/warning messages encountered
    '     during the tool's internal validation and update process.
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
        ByVal updateValues As Boolean, _
        ByVal envMgr As IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        ' Every exception below is turned into a returned message list instead of being thrown.
        Try
            ' The first call builds and caches the parameter definitions, which also creates
            ' m_gpUtilities.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            Dim updateParameters As Boolean
            ' The returned messages line up with parameter positions, so message 0 belongs to the
            ' raw DEM and message 1 to the lakes.
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'Update in_rawdem
            Dim msg As ESRI.ArcGIS.Geodatabase.IGPMessage
            Dim param As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim gpValue As IGPValue
            Dim strfullpath As String
            Dim apLayer As ApFramework9.ApLayer
            Dim apGpValue As ESRI.ArcGIS.Geodatabase.IGPValue

            ' When the raw DEM value is invalid, the configured RawDEM layer is packed into the
            ' parameter instead.
            msg = msgs.GetMessage(0)
            If (msg.IsError()) Then
                param = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(param)
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", strfullpath, True)
                apGpValue = ApConfigGPNoAHD.GPValueFromApLayer(strfullpath, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(apGpValue, param)
                updateParameters = True
            End If
            'Update in_lake_features
            msg = msgs.GetMessage(1)
            ' The same fallback is applied to the lake features using the configured Lake layer.
            If (msg.IsError()) Then
                param = paramvalues.Element(1)
                gpValue = m_gpUtilities.UnpackGPValue(param)
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Lake", strfullpath, True)
                apGpValue = ApConfigGPNoAHD.GPValueFromApLayer(strfullpath, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(apGpValue, param)
                updateParameters = True
            End If

            ' Item updated, update properties
            If (updateParameters) Then
                ' Validation runs again so the messages describe the substituted values rather
                ' than the rejected ones.
                msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            ' The schema and output updates below run only when no message has error severity.
            If (msgs.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError) Then

                'Add Lake layer to a new layers withaddtional fields
                Dim feaLayers As ApFramework9.ApLayers
                ' This local collection describes a Lake layer carrying a string LEVELELEV field;
                ' here it only supplies the tag name looked up further down.
                feaLayers = New ApFramework9.ApLayersClass

                Dim lakeLayer As ApFramework9.ApLayer
                lakeLayer = feaLayers.Create("Lake", True, ApFramework9.ApLayerType.apLayerFeatureLayer, ApFramework9.ApLayerCreation.apLayerLoadExisting)

                'add level elevation field
                Dim addFields As ApFramework9.ApFields
                Dim addField As ApFramework9.ApField
                addFields = lakeLayer.Fields

                addField = addFields.Create("LEVELELEV", ApFramework9.ApFieldMustExist.apFieldMustExistMultiple, esriFieldType.esriFieldTypeString)
                addFields.Add(addField, addField.TagName)

                feaLayers.Add(lakeLayer, lakeLayer.TagName)

                'Update output properties from rawdem
                param = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(param)
                ' Once a raw DEM is given, the output parameter's properties are derived from it
                ' and the environment, then packed back into index 2.
                If Not gpValue.IsEmpty Then
                    gpValue = m_gpUtilities.UnpackGPValue(param)
                    Dim outParam As ESRI.ArcGIS.Geoprocessing.IGPParameter = paramvalues.Element(2)
                    Dim gpOutValue As ESRI.ArcGIS.Geodatabase.IGPValue = m_gpUtilities.UnpackGPValue(outParam)
                    ApConfigGPNoAHD.UpdateOutputProperties(envMgr, gpValue, gpOutValue)
                    m_gpUtilities.PackGPValue(gpOutValue, outParam)
                End If

                'Update in_lake_features
                param = paramvalues.Element(1)
                gpValue = m_gpUtilities.UnpackGPValue(param)
                ' Once lakes are given, the lake parameter is refreshed with the fields of the
                ' configured layer found under the Lake tag.
                If Not gpValue.IsEmpty Then
                    lakeLayer = feaLayers.GetApLayerByTagName("Lake")
                    Dim fNameApLayer As ApFramework9.ApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, lakeLayer.TagName, "", True)
                    ApConfigGPNoAHD.UpdateGPParameterWithFields(param, fNameApLayer)
                End If

            End If

            ' The returned messages come from the last validation, the second pass if any value
            ' was substituted.
            Validate = msgs
        Catch ex As Exception
            ' Any exception during validation returns a message list holding the error text.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            ' The exception text is returned as a single error with code 2.
            errMsgs.AddError(2, ex.Message)
            Validate = errMsgs
        End Try

    End Function
#End Region

#Region "Execute Tool"
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            Dim msg As ESRI.ArcGIS.Geodatabase.IGPMessage
            Dim gpValue As IGPValue
            Dim gpParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim outParam As ESRI.ArcGIS.Geoprocessing.IGPParameter
            Dim strfullpath As String
            Dim layerPath As String
            Dim strPathMsg As String
            Dim apLayer As ApFramework9.ApLayer
            Dim apGpValue As ESRI.ArcGIS.Geodatabase.IGPValue

            Dim updateParameters As Boolean
            Dim nProgDebug As Integer
            ' Validation here neither updates values nor rechecks existence of outputs, and uses
            ' the definitions cached by Validate.
            Dim msgs As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim strErrMsg As String

            ' Any error-severity message forces the second validation pass, even when the error is
            ' on index 2 or 3.
            If (msgs.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError) Then
                updateParameters = True
            End If

            'Update in_rawdem
            msg = msgs.GetMessage(0)
            If (msg.IsError()) Then
                ' This is the same raw DEM fallback as in Validate, applied before running.
                gpParam = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "RawDEM", layerPath, True)
                apGpValue = ApConfigGPNoAHD.GPValueFromApLayer(layerPath, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(apGpValue, gpParam)
                updateParameters = True
            End If
            'Update in_lake_features
            msg = msgs.GetMessage(1)
            If (msg.IsError()) Then
                ' This is the same lake fallback as in Validate.
                gpParam = paramvalues.Element(1)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)
                apLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Lake", layerPath, True)
                apGpValue = ApConfigGPNoAHD.GPValueFromApLayer(layerPath, apLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(apGpValue, gpParam)
                updateParameters = True
            End If

            ' Item updated, update properties
            If (updateParameters) Then
                msgs = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If

            ' The flag is reused from here on to mean that a required input is still invalid.
            updateParameters = False

            'Validate the required input parameters of in_rawdem and in_lake_features
            msg = msgs.GetMessage(0)
            If (msg.IsError()) Then
                ' Errors remaining on either required input are reported, and the tool returns
                ' before doing any work.
                message.AddError(2, "in_rawdem_raster not defined properly.")
                updateParameters = True
            End If
            msg = msgs.GetMessage(1)
            If (msg.IsError()) Then
                message.AddError(2, "in_lake_features not defined properly.")
                updateParameters = True
            End If
            If (updateParameters) Then
                Return
            End If

            Dim inRawDEM As IGPValue
            gpParam = paramvalues.Element(0)
            inRawDEM = m_gpUtilities.UnpackGPValue(gpParam)

            Dim inLakeEA As IGPValue
            gpParam = paramvalues.Element(1)
            inLakeEA = m_gpUtilities.UnpackGPValue(gpParam)

            Dim outLevelDEM As ESRI.ArcGIS.Geodatabase.IGPValue
            outParam = paramvalues.Element(2)
            outLevelDEM = m_gpUtilities.UnpackGPValue(outParam)

            Dim fieldName As IGPValue
            ' The optional fill elevation field becomes plain text, or "" when no value object is
            ' returned.
            gpParam = paramvalues.Element(3)
            fieldName = m_gpUtilities.UnpackGPValue(gpParam)

            Dim pathPipeFeatureClass As String
            If fieldName Is Nothing Then
                pathPipeFeatureClass = ""
            Else
                pathPipeFeatureClass = fieldName.GetAsText()
            End If

            ' The program manager is fetched again exactly as in ParameterInfo, and its debug
            ' level is read for the main operation.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgrClass
                m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            nProgDebug = m_apProgMgr.iProgDebug

            'Define Schema
            Dim feaLayers As ApFramework9.ApLayers
            Dim demLayer As ApFramework9.ApLayer
            Dim fields As ApFramework9.ApFields
            Dim hashTemp As Hashtable

            ' hashTemp maps each layer tag to the user's GP value, so
            ' GetApLayersByGPValueCollection can bind each tagged layer to that value.
            hashTemp = New Hashtable

            feaLayers = New ApFramework9.ApLayersClass

            ' RawDEM is created with the load-existing option; Lake and LevelDEM use the shorter
            ' Create overloads.
            demLayer = feaLayers.Create("RawDEM", True, ApFramework9.ApLayerType.apLayerFeatureLayer, ApFramework9.ApLayerCreation.apLayerLoadExisting)
            feaLayers.Add(demLayer, demLayer.TagName)
            hashTemp.Add(demLayer.TagName, inRawDEM)

            'create in LakeEA layer
            demLayer = feaLayers.Create("Lake", True)

            fields = demLayer.Fields
            ' LEVELELEV is only required on the lakes when no fill elevation field was chosen;
            ' otherwise the chosen field name is passed to LevelDEM instead.
            If pathPipeFeatureClass = "" Then
                Dim addField As ApFramework9.ApField
                'add level elevation field
                addField = fields.Create("LEVELELEV", ApFramework9.ApFieldMustExist.apFieldMustExistMultiple, esriFieldType.esriFieldTypeString)
                fields.Add(addField, addField.TagName)
            End If
            feaLayers.Add(demLayer, demLayer.TagName)
            hashTemp.Add(demLayer.TagName, inLakeEA)

            'create out LevelDEM
            demLayer = feaLayers.Create("LevelDEM", False)
            fields = demLayer.Fields
            feaLayers.Add(demLayer, demLayer.TagName)
            hashTemp.Add(demLayer.TagName, outLevelDEM)

            ' The collection is replaced by the bound layers, and any error text stops the tool
            ' before processing.
            feaLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, feaLayers, hashTemp, strErrMsg, Nothing)

            If strErrMsg <> "" Then
                message.AddError(2, strErrMsg)
                Return
            End If

            Dim sSinkFactor As String

            ' The sink factor comes from the SinkEvaluation section of the configuration, with
            ' 1000 used when it is empty or not numeric. For example, "" and "abc" both become
            ' 1000, while "500" stays "500" and is later converted to 500 by CLng.
            sSinkFactor = m_apProgMgr.GetFunctionParam(m_configNodeName, "SinkEvaluation", "IntegerFactor")
            sSinkFactor = IIf(sSinkFactor = "", 1000, sSinkFactor)
            sSinkFactor = IIf(IsNumeric(sSinkFactor), sSinkFactor, 1000)

            'add content
            'check the layers
            demLayer = feaLayers.GetApLayerByTagName("RawDEM")

            Dim pRasterLayerTem As IRasterLayer
            Dim pGeoDataset As IGeoDataset
            Dim dZfactor As Double

            ' The RawDEM layer must hold a raster layer, and its raster is read as a geodataset to
            ' find the Z unit factor.
            pRasterLayerTem = CType(demLayer.pLayer, IRasterLayer)
            pGeoDataset = pRasterLayerTem.Raster
            dZfactor = ESRI.PRIREFEN.ApHydro.GDBHelper.ReturnZUnitFactorGP(pGeoDataset, message, strErrMsg)

            ' If the Z factor cannot be computed, the reason is logged and processing continues
            ' with a factor of 1.
            If strErrMsg <> "" Then
                message.AddMessage(strErrMsg)
                message.AddWarning("Z factor computation did not succeed. Using a factor of 1 instead!")
                dZfactor = 1
            End If
            'Check overwrite output
            Dim bOverwrite As Boolean
            ' When overwrite is enabled, an existing output is deleted first so that LevelDEM can
            ' write to the same location.
            bOverwrite = m_geoProcessor.OverwriteOutput
            If bOverwrite = True Then
                'Delete the output data if it exists
                If m_gpUtilities.Exists(outLevelDEM) = True Then
                    m_gpUtilities.Delete(outLevelDEM)
                End If
            End If

            ' The main operation receives the bound layers, the sink factor as Long, the field
            ' name or "", the Z factor, the debug level and the cancel tracker.
            ApHydro.ArcHydroOp.LevelDEM(feaLayers, CLng(sSinkFactor), pathPipeFeatureClass, dZfactor, nProgDebug, trackcancel, message, strErrMsg)

            ' Errors reported by LevelDEM are passed on, and the result is not added to the map.
            If strErrMsg <> "" Then
                message.AddError(2, strErrMsg)
                Return
            End If

            'add the level DEM layer
            If Me.m_gpUtilities.CanAddToMap Then
                demLayer = feaLayers.GetApLayerByTagName("LevelDEM")
                strfullpath = ApConfigGPNoAHD.GetApLayerFullPath(demLayer, strPathMsg)
                apGpValue = m_gpUtilities.CreateParameterValue(strfullpath, New ESRI.ArcGIS.Geoprocessing.GPRasterLayerType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                m_gpUtilities.PackGPValue(apGpValue, outParam)
                Me.m_gpUtilities.AddToMap(apGpValue, demLayer.Name, False, Nothing)
                outParam.Value.SetAsText(strfullpath)
            End If

        Catch ex As Exception
            ' Any unexpected exception is reported with its full ToString text, including the
            ' stack trace, as error code 2.
            message.AddError(2, ex.ToString)
            Return
        Finally
        End Try

    End Sub
#End Region


End Class
