' Implements a geoprocessing tool that writes, on each 'to' feature, a weighted average of a
' numeric field taken from 'from' features. An intersect feature class links the two sides by key
' and carries the percentage of each 'to' feature that every intersect record covers.
' ParameterInfo defines five positional parameters and creates the shared m_gpUtilities. Validate
' fills empty layer inputs from the Arc Hydro configuration and adds the transfer field to the
' derived output schema. Execute resolves the three layers, joins the intersect records to both
' sides in memory and stores the sums inside an edit session. Validate caches m_parameters and
' Execute uses it and m_gpUtilities without creating them, so ParameterInfo and Validate must run
' first.
#Region "Imports"
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.ApHydro
Imports System.IO
#End Region

''' <summary>
''' COM identity of the tool: the class GUID in Guid is repeated as the first ComClass argument, and
''' changing any of these values changes how the class is registered and found.
''' </summary>
<Guid("f8988937-e0bb-485a-8319-297f42639821"), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHTransferValue"), _
ComClass("f8988937-e0bb-485a-8319-297f42639821", "46341ec2-37c4-405c-a2ca-5dda32fa13d8", "09f601bb-c25a-4461-8254-572953cb210c"), _
ClassInterface(ClassInterfaceType.None)> _
Public Class AHTransferValue : Implements IGPFunction
    ''' <summary>
    ''' Returned by HelpContext, which narrows it to Integer.
    ''' </summary>
    Protected m_helpContextID As Int64 = 60050006
    Protected m_metaDataFile As String = "WeightedAverage_archydro.xml" ' from AH_Help.TOC(original archydro.xml)
    ''' <summary>
    ''' Parameter definitions cached on the first Validate call from ParameterInfo; Execute
    ''' validates against this cache and does not fill it itself.
    ''' </summary>
    Protected m_parameters As IArray
    ''' <summary>
    ''' Created lazily by ParameterInfo and then shared by Validate and Execute for validating,
    ''' packing and unpacking values and for the edit session.
    ''' </summary>
    Protected m_gpUtilities As IGPUtilities3
    Protected m_geoProcessor As IGeoProcessor2

    ''' <summary>
    ''' Looked up again in ParameterInfo and Execute; Validate passes whatever instance was last
    ''' stored here to its GetApLayer calls.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr ' Application Framework program manager
    ''' <summary>
    ''' Set only when a program manager is found in the map; otherwise it keeps its previous value.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Returned by LoadXml when a new program manager is created, and passed back to
    ''' GetProgMgrInMap on later lookups.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Full path of the configuration file loaded when no program manager exists in the map.
    ''' </summary>
    Private m_ahdName As String


    ''' <summary>
    ''' Creates a geoprocessor instance when the tool object is constructed.
    ''' </summary>
    Public Sub New()
        m_geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()
    End Sub

    ''' <summary>
    ''' FullName asks the function factory for this same string, so the two must stay equal.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "WeightedAverage"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Weighted Average"
        End Get
    End Property

    ''' <summary>
    ''' Builds five parameters in a fixed order: from layer (0), transfer field (1), to layer (2),
    ''' intersect layer (3) and derived output (4). Validate and Execute read values by these
    ''' positions. Any exception yields Nothing instead of an array.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' The same variable is passed to each of the three GetApLayer calls below and is not
            ' read afterwards in this property.
            Dim configkey As String = Nothing
            Try

                ' The only place m_gpUtilities is created, so ParameterInfo has to run before
                ' Validate or Execute use it.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                ' Reserved here, and should occur inside. Should be consistent with Execute method
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' Without a program manager in the map, a new one loads ArcHydroTools.xml from the
                ' application path, and the node name it returns is kept for later lookups.
                ' Otherwise the project name is read from the current map.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' Get Ah Project name from map
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name,
                        m_apProgMgr.pMap)
                End If


                Dim parameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pApLayer As ApFramework9.ApLayer
                Dim paramFrom As IGPParameterEdit
                Dim paramJoinField As IGPParameterEdit
                Dim paramTo As IGPParameterEdit
                Dim paramIntersect As IGPParameterEdit
                Dim paramOut As IGPParameterEdit
                Dim outputDomain As IGPDomain

                ' The default and description of in_from_features come from the configured layer
                ' tagged IntersectFrom.
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", configkey, True)
                paramFrom = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_from_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(paramFrom)

                ' transfer field
                outputDomain = ApConfigGPNoAHD.ReturnNumericFieldDomain()
                ' The transfer field parameter is a field chooser whose values are limited by the
                ' domain from ReturnNumericFieldDomain.
                paramJoinField = New ESRI.ArcGIS.Geoprocessing.GPParameterClass
                With paramJoinField
                    .DataType = New ESRI.ArcGIS.Geodatabase.FieldType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .DisplayName = "From Transfer Value Field"
                    .Name = "from_transfer_field"
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    ' The dependency ties the field list to whatever in_from_features holds, so
                    ' the chooser offers fields of the 'from' layer.
                    .AddDependency("in_from_features")
                    .Enabled = True
                    .Domain = outputDomain
                End With
                parameterArray.Add(paramJoinField)

                ' in_to_features is built from the configured IntersectTo layer in the same way as
                ' the 'from' layer.
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", configkey, True)
                paramTo = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_to_features", ESRI.ArcGIS.Geoprocessing.esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(paramTo)

                'also need intersect layer
                ' get IntersectLayer ApLayer
                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", configkey, True) 'assumes it has been initialized
                ' in_intersect_features comes from the configured IntersectPoly layer, whose
                ' records hold the keys and percentages used in Execute.
                paramIntersect = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApLayer, "in_intersect_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                parameterArray.Add(paramIntersect)

                ' Derived output; Validate packs the edited copy of the 'to' schema into it.
                paramOut = ApConfigGPNoAHD.GetGPParameterDerivedFeatureTypeClass("out_featureclass", "Output FeatureClass")
                parameterArray.Add(paramOut)

                Return parameterArray  'return array object that holds all parameters

            Catch ex As System.Exception
                Return Nothing
            Finally
                ' Forces a collection and waits for finalizers, so runtime wrappers created while
                ' building the parameters are finalized before returning, whether or not an
                ' exception occurred.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Validates with the base utilities, then substitutes configured layers for any of the three
    ''' layer inputs that failed and validates again. When no error remains, it describes the
    ''' transfer field on the output schema.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Dim pApLayer As ApFramework9.ApLayer
        Dim gpMessage As IGPMessage
        Dim bSearch As Boolean 'if we need to call validate again
        Dim gpParam As IGPParameter
        Dim gpValue As IGPValue
        Dim configKey As String = Nothing
        Try
            ' Fills the cached definitions the first time; this call also creates m_gpUtilities
            ' when it is still Nothing.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            ' Message indexes line up with parameter positions: 0 from layer, 1 transfer field, 2
            ' to layer, 3 intersect layer.
            Dim pGPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, CType(envMgr, IGPEnvironmentManager))

            ' If the from layer fails (for example, left empty), its value is replaced by the
            ' configured IntersectFrom layer and a second validation is requested.
            gpMessage = pGPMessages.GetMessage(0)
            If gpMessage.IsError Then
                gpParam = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", configKey, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(configKey, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)

                bSearch = True

            End If

            ' Index 1, the transfer field, has no configured default, so the next check is the to
            ' layer at index 2.
            gpMessage = pGPMessages.GetMessage(2) ''in_to_features
            If gpMessage.IsError Then
                gpParam = paramvalues.Element(2)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", configKey, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(configKey, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                bSearch = True

            End If

            ' Same substitution for the intersect layer using the IntersectPoly configuration.
            gpMessage = pGPMessages.GetMessage(3) ''in_intersect_poly
            If gpMessage.IsError Then
                gpParam = paramvalues.Element(3)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", configKey, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(configKey, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)

                bSearch = True

            End If
            ' Validation runs again only after a substitution, so the returned messages reflect
            ' the packed defaults.
            If bSearch Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, CType(envMgr, IGPEnvironmentManager))
            End If

            ' Schema editing runs only when every parameter is usable; with any error, the
            ' messages are returned unchanged.
            If pGPMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                ' need to add field to output so GP auto field assignment works
                Dim fromFields, toFields, newToFields As IGPValue
                Dim fromField As IGPParameter = paramvalues.Element(0)
                fromFields = m_gpUtilities.UnpackGPValue(fromField)

                gpParam = paramvalues.Element(1)
                ' The chosen field name as text, used both to read its type from the 'from' schema
                ' and as the new field's name.
                Dim fieldToAdd As String = gpParam.Value.GetAsText()

                Dim toFieldParam As IGPParameter = paramvalues.Element(2)
                toFields = m_gpUtilities.UnpackGPValue(toFieldParam)

                ' first copy the field collection - so that we don't edit it
                newToFields = CType(toFields, IClone).Clone() 'this the output
                ' figure out fields
                Dim toDEForigTable As IDETable = m_gpUtilities.DecodeDETable(newToFields)
                ' The type of the new output field is copied from this field in the 'from' schema.
                Dim fieldFromI As IField = m_gpUtilities.FindField(fromFields, fieldToAdd)

                ' When the cloned value does not decode to a table description, the output
                ' parameter is not set here.
                If Not toDEForigTable Is Nothing Then
                    Dim fieldI As IField
                    fieldI = m_gpUtilities.FindField(newToFields, fieldToAdd) 'Add field to existing table
                    ' The field is added only when the 'to' schema lacks it. If the 'to' layer
                    ' already has the chosen field, the clone is passed to the output unchanged
                    ' instead of gaining a duplicate.
                    If fieldI Is Nothing Then
                        Dim toFieldsEdit As IFieldsEdit = CType(toDEForigTable.Fields, IFieldsEdit)
                        ' Add the transfer field to the Fields collection.
                        Dim newFieldToAdd As IFieldEdit = New Field
                        newFieldToAdd.Name = fieldToAdd
                        newFieldToAdd.Type = fieldFromI.Type
                        toFieldsEdit.AddField(CType(newFieldToAdd, IField))
                        ' The edited field collection is assigned back to the cloned table
                        ' description, leaving the input value unchanged.
                        toDEForigTable.Fields = CType(toFieldsEdit, IFields)
                    End If
                    ' Element 4 is out_featureclass. It gets the edited copy of the
                    ' in_to_features schema, so later tools can see the transfer field.
                    Dim toFieldsParamOut As IGPParameter = paramvalues.Element(4)
                    m_gpUtilities.PackGPValue(newToFields, toFieldsParamOut)
                End If

            End If

            ' On success, the caller receives the last validation messages, including the second
            ' pass when defaults were substituted.
            Validate = pGPMessages

        Catch ex As Exception
            ' Any exception is returned as an error message rather than propagating out of validation.
            Dim errMessages As IGPMessages = New GPMessagesClass
            ' The exception text becomes the only message returned.
            errMessages.AddError(2, ex.Message)
            Validate = errMessages
        End Try
    End Function


    ''' <summary>
    ''' Repeats the validation and default substitution, stops after reporting any input still in
    ''' error, and resolves the layers from configuration. It then adds the transfer field to the to
    ''' class if missing. Each 'to' feature receives the sum of (PCTTO / 100) × source value over
    ''' its intersect records.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim relClassFromInter, relClassToInter As IRelationshipClass

        Dim outSearchCursor As IFeatureCursor
        Try
            ' Values are checked without being updated, unlike the call made by Validate.
            Dim pGPMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, CType(envMgr, IGPEnvironmentManager))
            Dim ouputFieldName As String
            Dim bSearch As Boolean 'if we need to call validate again
            ' Any error, including one on the transfer field, forces the second validation below
            ' even if no default gets substituted.
            If pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bSearch = True
            End If

            Dim gpMessage As IGPMessage = pGPMessages.GetMessage(0)
            Dim pApLayer As ApFramework9.ApLayer
            Dim configKey As String = Nothing
            Dim gpParam As IGPParameter
            Dim gpValue As IGPValue

            ' Same substitution as in Validate: a failing layer input takes the configured layer,
            ' and validation is repeated.
            If gpMessage.IsError Then
                gpParam = paramvalues.Element(0)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectFrom", configKey, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(configKey, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)

                bSearch = True
            End If

            gpMessage = pGPMessages.GetMessage(2) ''in_to_feature
            If gpMessage.IsError Then
                gpParam = paramvalues.Element(2)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectTo", configKey, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(configKey, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)
                bSearch = True

            End If

            gpMessage = pGPMessages.GetMessage(3) ''in_intersect_poly
            If gpMessage.IsError Then
                gpParam = paramvalues.Element(3)
                gpValue = m_gpUtilities.UnpackGPValue(gpParam)

                pApLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "IntersectPoly", configKey, True)
                gpValue = ApConfigGPNoAHD.GPValueFromApLayer(configKey, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(gpValue, gpParam)

                bSearch = True

            End If
            If bSearch Then
                pGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, CType(envMgr, IGPEnvironmentManager))
            End If

            'double check error again - ideally we can't bypass validate, there we need to check to make sure we can exit 
            bSearch = False
            ' After the last validation, each of the four inputs is checked separately, so every
            ' bad input is reported before the method returns.
            gpMessage = CType(pGPMessages.GetMessage(0), IGPMessage)
            If gpMessage.IsError Then
                message.AddError(2, "in_from_features not defined properly.")
                bSearch = True

            End If
            gpMessage = CType(pGPMessages.GetMessage(1), IGPMessage)
            If gpMessage.IsError Then
                message.AddError(2, "uniqueid_field_transfer not defined properly.")
                bSearch = True

            End If
            gpMessage = CType(pGPMessages.GetMessage(2), IGPMessage)
            If gpMessage.IsError Then
                message.AddError(2, "in_to_features not defined properly.")
                bSearch = True
            End If
            gpMessage = CType(pGPMessages.GetMessage(3), IGPMessage)
            If gpMessage.IsError Then
                message.AddError(2, "in_intersect_features not defined properly.")
                bSearch = True
            End If

            ' Nothing has been edited yet, so returning here leaves all data untouched.
            If bSearch Then
                Return
            End If

            ' Unpacked values for the four inputs, in the same positional order as ParameterInfo.
            Dim fromFields As IGPValue  'Store
            Dim transField As IGPValue
            Dim toFields As IGPValue
            Dim intersectFields As IGPValue

            gpParam = paramvalues.Element(0)
            fromFields = m_gpUtilities.UnpackGPValue(gpParam)
            gpParam = paramvalues.Element(1)
            transField = m_gpUtilities.UnpackGPValue(gpParam)
            gpParam = paramvalues.Element(2)
            toFields = m_gpUtilities.UnpackGPValue(gpParam)
            gpParam = paramvalues.Element(3)
            intersectFields = m_gpUtilities.UnpackGPValue(gpParam)

            ' Reserved here, and should occur inside. Should be consistent with ParameterInfo
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            ' Same program manager resolution as in ParameterInfo, so both use the same
            ' configuration and project for the layer lookups.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                ' Get Ah Project name from map
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name,
                    m_apProgMgr.pMap)
            End If

            ' create in_memory layer that represent the relationship classes
            Dim layers As ApFramework9.ApLayers
            Dim resultLayers As ApFramework9.ApLayers
            Dim apLayer As ApFramework9.ApLayer
            Dim apField As ApFramework9.ApField
            Dim apFields As ApFramework9.ApFields
            Dim pApLayersHash As Hashtable
            Dim errMsg As String = Nothing

            ' Maps each tag name to the value the user supplied, while the layers collection
            ' describes the fields each layer must have.
            pApLayersHash = New Hashtable
            layers = New ApFramework9.ApLayers

            ' Template for the 'from' layer: only a HYDROID key field is required.
            apLayer = layers.Create("IntersectFrom", True, ApFramework9.ApLayerType.apLtFeatureClass, ApFramework9.ApLayerCreation.apLcNone, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasNO, ApFramework9.ApHas.apHasNO, "", True)
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apFmeYES, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            layers.Add(apLayer, apLayer.TagName)
            pApLayersHash.Add(apLayer.TagName, fromFields)

            ' The 'to' layer template also requires only HYDROID, which the intersect records
            ' reference through KEYTO.
            apLayer = layers.Create("IntersectTo", True, ApFramework9.ApLayerType.apLtFeatureClass, ApFramework9.ApLayerCreation.apLcNone, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasNO, ApFramework9.ApHas.apHasNO, "", True)
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apFmeYES, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            layers.Add(apLayer, apLayer.TagName)
            pApLayersHash.Add(apLayer.TagName, toFields)

            ' The intersect template requires HYDROID, KEYFROM, KEYTO, PCTFROM and PCTTO, each
            ' declared here with string type.
            apLayer = layers.Create("IntersectPoly", True, ApFramework9.ApLayerType.apLtFeatureClass, ApFramework9.ApLayerCreation.apLcNone, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApFramework9.ApHas.apHasNO, ApFramework9.ApHas.apHasNO, "", True)
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID", ApFramework9.ApFieldMustExist.apFmeYES, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("KEYFROM", ApFramework9.ApFieldMustExist.apFmeYES, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("KEYTO", ApFramework9.ApFieldMustExist.apFmeYES, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("PCTFROM", ApFramework9.ApFieldMustExist.apFmeYES, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            apField = apFields.Create("PCTTO", ApFramework9.ApFieldMustExist.apFmeYES, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            apFields.Add(apField, apField.TagName)
            layers.Add(apLayer, apLayer.TagName)
            pApLayersHash.Add(apLayer.TagName, intersectFields)
            'create gp layer - either create GPEnv objects - in_memory feature class.  We need to give tagname, and features list GPvaluecollection and from features
            'we also need plugin information - so we need to call the plugin again
            resultLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, layers, pApLayersHash, errMsg, Nothing)
            ' Any non-empty message stops the run before any field is added or value written.
            If errMsg <> "" Then
                message.AddError(2, errMsg)
                Return
            End If

            Dim apLayerFrom As ApFramework9.ApLayer
            Dim apLayerTo As ApFramework9.ApLayer
            Dim apLayerIntersect As ApFramework9.ApLayer
            ' The three resolved layers are found by the same tag names used to build the
            ' templates.
            apLayerFrom = resultLayers.GetApLayerByTagName("IntersectFrom")
            Dim fromFlayer As IFeatureLayer = CType(apLayerFrom.pLayer, IFeatureLayer)
            Dim fromFC As IFeatureClass = fromFlayer.FeatureClass
            apLayerTo = resultLayers.GetApLayerByTagName("IntersectTo")
            Dim toFlayer As IFeatureLayer = CType(apLayerTo.pLayer, IFeatureLayer)
            Dim toFC As IFeatureClass = toFlayer.FeatureClass
            apLayerIntersect = resultLayers.GetApLayerByTagName("IntersectPoly")
            Dim intersectFlayer As IFeatureLayer = CType(apLayerIntersect.pLayer, IFeatureLayer)
            Dim intersectFC As IFeatureClass = intersectFlayer.FeatureClass
            Dim pathIntersect As String = ApConfigGPNoAHD.GetApLayerFullPath(apLayerIntersect, ouputFieldName)

            Dim fromField As ApFramework9.ApField
            Dim toField As ApFramework9.ApField

            '' first get the fields we are going to use in the in_memory layer
            fromField = apLayerFrom.Fields().GetApFieldByTagName("HYDROID")
            ' Fields are found by tag, and their Name property is what FindField uses on the
            ' resolved classes.
            toField = apLayerTo.Fields().GetApFieldByTagName("HYDROID")
            Dim transferFieldIdx As Int32
            Dim transferField2Idx As Int32
            transferFieldIdx = toFC.FindField(transField.GetAsText())

            ' FindField returns -1 when the field is absent. The field is then created on the 'to'
            ' class with the name from the parameter and the type of the same field in the 'from'
            ' class, matching what Validate put on the output schema.
            If transferFieldIdx < 0 Then
                Dim transFieldOrig As IField
                transFieldOrig = fromFC.Fields.Field(fromFC.FindField(transField.GetAsText()))
                Dim newField As IFieldEdit = New Field
                With newField
                    .Type = transFieldOrig.Type
                    .Name = transField.GetAsText()
                End With
                message.AddMessage(transField.GetAsText())
                toFC.AddField(CType(newField, IField))

            End If

            ' The index is looked up again because adding a field can make the earlier result
            ' stale.
            transferFieldIdx = toFC.FindField(transField.GetAsText())
            ' Index of the source value in the 'from' class, read for every related 'from'
            ' feature.
            transferField2Idx = fromFC.FindField(transField.GetAsText())
            Dim fromFieldIdx As Int32
            Dim toFieldIdx As Int32

            fromFieldIdx = fromFC.FindField(fromField.Name)
            toFieldIdx = toFC.FindField(toField.Name)

            Dim intersectKeyFromField As ApFramework9.ApField = apLayerIntersect.Fields().GetApFieldByTagName("KEYFROM")
            Dim intersectKeyToField As ApFramework9.ApField = apLayerIntersect.Fields().GetApFieldByTagName("KEYTO")
            Dim intersectPctToField As ApFramework9.ApField = apLayerIntersect.Fields().GetApFieldByTagName("PCTTO")
            ' Only PCTTO is read in the loop; PCTFROM is required by the template but not used
            ' here.
            Dim pctFieldToIdx As Int32 = intersectFC.FindField(intersectPctToField.Name)

            message.AddMessage("Joining 'from' feature class...")

            ' In-memory one-to-one relationship matching each intersect record's KEYFROM to the
            ' HYDROID of a 'from' feature.
            relClassFromInter = GDBHelper.JoinObjectClassesInMemory(CType(intersectFC, IObjectClass), CType(fromFC, IObjectClass), esriRelCardinality.esriRelCardinalityOneToOne,
                intersectKeyFromField.Name, fromField.Name, errMsg)
            message.AddMessage("Joining 'to' feature class...")
            ' Second relationship matching intersect KEYTO to the HYDROID of a 'to' feature; from
            ' the 'to' side it yields all intersect records with that key.
            relClassToInter = GDBHelper.JoinObjectClassesInMemory(CType(intersectFC, IObjectClass), CType(toFC, IObjectClass), esriRelCardinality.esriRelCardinalityOneToOne,
                intersectKeyToField.Name, toField.Name, errMsg)
            message.AddMessage("Transferring value...")
            ' Writes to the 'to' class happen inside this edit session, which is periodically
            ' closed and reopened below.
            m_gpUtilities.SetupEditSession(CType(toFC, IClass))
            Dim fcFromSet As ISet
            Dim fcToSet As ISet
            Dim toValue As Object
            Dim toFeature As IFeature
            Dim fromFeature As IFeature
            Dim weightedSum As Double
            ' A Nothing filter visits every 'to' feature; recycling is off so each feature
            ' returned is its own object that can be changed and stored.
            outSearchCursor = toFC.Search(Nothing, False)
            Dim toFeat As IFeature = outSearchCursor.NextFeature()
            Dim counter As Int64 = 0
            While Not toFeat Is Nothing
                ' Intersect records whose KEYTO equals this feature's HYDROID.
                fcToSet = relClassToInter.GetObjectsRelatedToObject(toFeat)
                fcToSet.Reset()
                toFeature = CType(fcToSet.Next(), IFeature)
                ' Reset per feature, so a feature with no intersect records, or only records with
                ' null values, is stored with 0.
                weightedSum = 0.0

                Do While Not toFeature Is Nothing
                    ' Percentage of the 'to' feature covered by this intersect record; a null
                    ' value skips the record.
                    toValue = toFeature.Value(pctFieldToIdx)
                    If Not IsDBNull(toValue) Then
                        fcFromSet = relClassFromInter.GetObjectsRelatedToObject(toFeature)
                        fcFromSet.Reset()
                        fromFeature = CType(fcFromSet.Next(), IFeature)
                        If Not fromFeature Is Nothing Then
                            Dim fromValue As Object = fromFeature.Value(transferField2Idx)
                            If Not IsDBNull(fromValue) Then
                                ' Example: two intersect records with PCTTO 60 and 40 whose 'from'
                                ' features hold 10 and 20 give 0.6 × 10 + 0.4 × 20 = 14.
                                weightedSum = weightedSum + (toValue / 100) * fromValue
                            End If
                        End If
                        ' Each related set is released as soon as it is read, so at most one per
                        ' record is held at a time.
                        Marshal.ReleaseComObject(fcFromSet)
                        fcFromSet = Nothing
                    End If
                    toFeature = CType(fcToSet.Next(), IFeature)
                Loop

                ' The sum is written to the transfer field and stored immediately for this
                ' feature.
                toFeat.Value(transferFieldIdx) = weightedSum
                toFeat.Store()
                counter = counter + 1
                ' After every 1000 stores, the session is closed, garbage is collected and the
                ' session reopens. With 2500 features this happens twice, and the last 500 are
                ' closed at the end of the loop.
                If counter = 1000 Then
                    m_gpUtilities.CleanupEditSession(False)
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    m_gpUtilities.SetupEditSession(CType(toFC, IClass))
                    counter = 0
                End If
                Marshal.ReleaseComObject(fcToSet)
                fcToSet = Nothing
                toFeat = outSearchCursor.NextFeature()
            End While

            ' Normal end of the run closes the session with False, as the periodic closes do.
            m_gpUtilities.CleanupEditSession(False)

        Catch ex As Exception
            ' The full exception text is reported, and the session is closed with True, unlike the
            ' False used on the normal path.
            message.AddError(2, ex.ToString)
            m_gpUtilities.CleanupEditSession(True)
        Finally
            ' The cursor and both in-memory relationships are released whether the run finished,
            ' returned early or failed.
            If outSearchCursor IsNot Nothing Then
                Marshal.ReleaseComObject(outSearchCursor)
                outSearchCursor = Nothing
            End If
            If relClassFromInter IsNot Nothing Then
                Marshal.ReleaseComObject(relClassFromInter)
                relClassFromInter = Nothing
            End If
            If relClassToInter IsNot Nothing Then
                Marshal.ReleaseComObject(relClassToInter)
                relClassToInter = Nothing
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Resolved through the function factory by the same name that Name returns.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim aHGPFunctionF As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(aHGPFunctionF.GetFunctionName("WeightedAverage"), IName)
        End Get
    End Property

    ''' <summary>
    ''' No custom renderer is supplied for any parameter.
    ''' </summary>
    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        GetRenderer = Nothing
    End Function

    ''' <summary>
    ''' Exposes the stored help context id.
    ''' </summary>
    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            ' Compiled help file used together with HelpContext.
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    ''' <summary>
    ''' Always reports the tool as licensed; no license check is made.
    ''' </summary>
    Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            ' Metadata file name set when the field is initialized.
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            'If you want to diplay a UI, then you need to return a UID that identifies a class registered with the ArcGIS Component Category Manager as an IGPCommandDialog co-class
            Return Nothing
        End Get
    End Property

End Class
