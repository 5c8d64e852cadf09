' Wraps a stream-slope assignment operation as an ArcGIS geoprocessing tool with four parameters:
' stream features, a starting elevation, an elevation drop and a derived output feature class.
' ParameterInfo reads the Arc Hydro document and project names from the geoprocessor environment
' and loads their configuration. It fills the shared fields that Validate and Execute later read,
' so it has to run before them. Validate replaces a failing stream input with the configured
' "Stream" layer and adds the FromElev/ToElev fields to the output schema. Execute validates
' again, resolves the stream layer and its four tagged fields, calls ArcHydroOp.AssignStreamSlope
' and, on success, saves the configuration node back to the document.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display

Imports ApFramework9


''' <summary>
''' The COM GUIDs and ProgId register the class so the geoprocessing framework can create it through
''' COM.
''' </summary>
<ComClass("a0fc5ca9-e448-4a9f-a274-83942d2af3fa", "e36fa543-b6e5-4cd0-8c95-6fac6613cd60", _
"f6691f02-6d6e-4262-910b-b341bde56d66"), _
System.Runtime.InteropServices.ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHAssignStreamSlope")> _
Public Class AHAssignStreamSlope
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

    'Private member variables
    ReadOnly m_metaDataFile As String = "AssignStreamSlope_archydro.xml"
    ''' <summary>
    ''' Held as Long but returned through the Integer HelpContext property.
    ''' </summary>
    ReadOnly m_helpContextID As Long = 60030002

    ''' <summary>
    ''' Created in ParameterInfo rather than in the constructor, so Validate and Execute depend on
    ''' ParameterInfo having run first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    Private m_geoProcessor As IGeoProcessor
    ''' <summary>
    ''' The document name, project name, manager and node name are set in ParameterInfo and set
    ''' again at the start of each Execute from the "ahdocument" and "ahprojectname" environment
    ''' values.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgWorkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' Caches the parameter definitions on the first Validate; Execute validates against this same
    ''' cached array.
    ''' </summary>
    Private m_parameters As IArray

    Sub New()
        ' The geoprocessor is used only to read environment values.
        m_geoProcessor = New GeoProcessorClass()
    End Sub

    'Interface Implementations
#Region "IGPFunction Interface Implementation"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            ' Must match the name that FullName passes to the function factory.
            Name = "AssignStreamSlope"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            DisplayName = "Assign Stream Slope"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' Each Get rebuilds the whole array and reloads the configuration; any exception makes
            ' the property return Nothing.
            Try
                'input (stream feature layer)

                'Set up a few environment values
                m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities
                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                ' The value returned here replaces the document name and is used for loading and
                ' saving from now on.
                m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
                m_apProgMgr = New ApProgWorkMgr
                ' The returned node name is the key for every later configuration lookup in this
                ' class.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Dim pVariantArray As IArray = New ESRI.ArcGIS.esriSystem.Array

                '2. INPUT:Stream
                Dim sErrMsg As String
                Dim pApLayer As ApLayer
                ' The configured "Stream" layer provides the default value of the input parameter;
                ' sErrMsg is not checked here.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", sErrMsg)


                Dim pParam As IGPParameterEdit
                ' Becomes parameter index 0, which Validate and Execute read as the stream input.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_stream_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)

                pVariantArray.Add(pParam)

                'New Elevation Starting value
                Dim pGPLong As IGPLong

                Dim pNumDomain As IGPNumericDomain
                Dim defaultVal As String
                Dim defaultLongValue As String
                ' Reads the "StartElevation" setting of "AssignStreamSlope". An empty or
                ' non-numeric value falls back to 10000, so "" and "abc" both give 10000 and
                ' "12000" stays "12000".
                defaultVal = m_apProgMgr.GetFunctionParam(m_configNodeName, "AssignStreamSlope", "StartElevation", "")
                defaultVal = IIf(defaultVal = "", 10000, defaultVal)
                defaultVal = IIf(IsNumeric(defaultVal), defaultVal, 10000)

                'New Elevation drop value
                defaultLongValue = m_apProgMgr.GetFunctionParam(m_configNodeName, "AssignStreamSlope", "DropElevation", "")
                ' The "DropElevation" setting is handled the same way and falls back to 10.
                defaultLongValue = IIf(defaultLongValue = "", 10, defaultLongValue)
                defaultLongValue = IIf(IsNumeric(defaultLongValue), defaultLongValue, 10)

                pGPLong = New GPLong
                ' CLng rounds fractional settings, so "12000.6" becomes 12001.
                pGPLong.Value = CLng(defaultVal)
                pNumDomain = New ESRI.ArcGIS.Geoprocessing.GPNumericDomain
                ' Values below 10000 fail validation, so a configured default such as 5000 passes
                ' IsNumeric but is then rejected by this domain.
                pNumDomain.LowLimit = 10000
                pNumDomain.LowLimitInclusive = True

                pParam = New GPParameter
                With pParam
                    ' Parameter index 1, which Execute reads as the start elevation.
                    .Name = "number_start_elevation"
                    .DisplayName = "High number for starting elevation"
                    .DataType = New ESRI.ArcGIS.Geoprocessing.GPLongType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Value = pGPLong
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = pNumDomain
                End With
                pVariantArray.Add(pParam)

                pGPLong = New GPLong
                pGPLong.Value = CLng(defaultLongValue)
                pNumDomain = New ESRI.ArcGIS.Geoprocessing.GPNumericDomain
                ' The drop must be at least 10; the bound is inclusive, so 10 itself is accepted.
                pNumDomain.LowLimit = 10
                pNumDomain.LowLimitInclusive = True

                pParam = New GPParameter
                With pParam
                    ' Parameter index 2, which Execute reads as the drop value.
                    .Name = "number_drop_elevation"
                    .DisplayName = "Elevation drop value"
                    .DataType = New ESRI.ArcGIS.Geoprocessing.GPLongType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Value = pGPLong
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = pNumDomain
                End With
                pVariantArray.Add(pParam)


                'Output features
                pParam = ApConfigGP.GetGPParameterDerivedFeatureTypeClass("out_features", "Output FeatureClass")
                pVariantArray.Add(pParam)


                ' The order of the Add calls fixes the indices 0 to 3 that Validate and Execute
                ' use.
                ParameterInfo = pVariantArray


            Catch ex As Exception
                ParameterInfo = Nothing
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            Dim pApLayer As ApLayer
            Dim pMessage As IGPMessage
            Dim pNewValue As IGPValue
            Dim bRevalidate As Boolean
            Dim pParam As IGPParameter
            Dim pValue As IGPValue
            Dim sErrMsg As String
            Dim pMessages As IGPMessages
            Dim pFromElevField As ApField
            Dim pInValue As IGPValue
            Dim pOutValue As IGPValue
            Dim pInParam As IGPParameter
            Dim pDETable As IDETable
            Dim pOutParam As IGPParameter
            Dim pClone As IClone
            Dim pToElevField As ApField
            Dim pFieldsEdit As IFieldsEdit
            Dim pFromField As IField
            Dim pToField As IField
            Dim pFromFieldEdit As IFieldEdit
            Dim pToFieldEdit As IFieldEdit

            ' Building the definitions only once avoids reloading the configuration on every
            ' validation pass.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If
            ' The first message refers to the stream input at index 0, and that message is the one
            ' checked next.
            pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            pMessage = pMessages.GetMessage(0)
            If pMessage.IsError() Then
                ' If the stream input fails, the value from the configured "Stream" layer is
                ' packed into parameter 0. Validation then runs again so the returned messages
                ' reflect the replacement.
                pParam = paramvalues.Element(0)
                pValue = m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", sErrMsg)
                pNewValue = ApConfigGP.GPValueFromApLayer(sErrMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pNewValue, pParam)
                bRevalidate = True
            End If
            If bRevalidate Then
                pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If
            ' The output schema is derived only when no parameter has an error.
            If pMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                pInParam = paramvalues.Element(0)
                pInValue = m_gpUtilities.UnpackGPValue(pInParam)
                pClone = pInValue
                ' Cloning keeps the schema edits below off the user's original input value.
                pOutValue = pClone.Clone()
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", sErrMsg)
                ' The elevation field names come from the configuration by tag, not from fixed
                ' strings.
                pFromElevField = pApLayer.Fields.GetApFieldByTagName("FromElev")
                pToElevField = pApLayer.Fields.GetApFieldByTagName("ToElev")
                ' DecodeDETable gives Nothing when the value does not describe a table, and the
                ' schema step is then skipped.
                pDETable = m_gpUtilities.DecodeDETable(pOutValue)
                If Not pDETable Is Nothing Then
                    pFromField = m_gpUtilities.FindField(pOutValue, pFromElevField.Name)
                    pToField = m_gpUtilities.FindField(pOutValue, pToElevField.Name)
                    pFieldsEdit = pDETable.Fields
                    ' Each missing elevation field is added with its configured name and type.
                    ' Downstream tools then see the fields that Execute will fill; fields that
                    ' already exist are left as they are.
                    If pFromField Is Nothing Then
                        pFromFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                        pFromFieldEdit.Name = pFromElevField.Name
                        pFromFieldEdit.Type = pFromElevField.FieldType
                        pFieldsEdit.AddField(pFromFieldEdit)
                    End If
                    If pToField Is Nothing Then
                        pToFieldEdit = New ESRI.ArcGIS.Geodatabase.Field
                        pToFieldEdit.Name = pToElevField.Name
                        pToFieldEdit.Type = pToElevField.FieldType
                        pFieldsEdit.AddField(pToFieldEdit)
                    End If
                    pDETable.Fields = pFieldsEdit
                    ' The extended clone is packed into the input parameter and into the output at
                    ' index 3, so both show the same schema.
                    m_gpUtilities.PackGPValue(pOutValue, pInParam)
                    pOutParam = paramvalues.Element(3)
                    m_gpUtilities.PackGPValue(pOutValue, pOutParam)
                End If
            End If
            Validate = pMessages
        Catch ex As Exception
            Dim pErrMessages As IGPMessages = New GPMessages
            ' Any exception during validation is reported as a single error with code 2.
            pErrMessages.AddError(2, ex.Message)
            Validate = pErrMessages
        End Try
    End Function

#End Region

#Region "IGPFunction Interface Implementation (continued)"
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            Dim pMessages As IGPMessages
            Dim pApField As ApField
            Dim pApFields As ApFields
            Dim pApLayer As ApLayer
            Dim pApLayers As ApLayers
            Dim pOutApLayers As ApLayers
            Dim pDropValue As IGPValue
            Dim sErrMsg As String
            Dim pFromElevField As ApField
            Dim pFromNodeField As ApField
            Dim pToNodeField As ApField
            Dim pToElevField As ApField
            Dim pMessage As IGPMessage
            Dim pNewValue As IGPValue
            Dim pGPValueColl As Hashtable
            Dim bError As Boolean
            Dim pInValue As IGPValue
            Dim pInParam As IGPParameter
            Dim pParam As IGPParameter
            Dim pValue As IGPValue
            Dim pStartValue As IGPValue
            Dim pStreamLayer As ApLayer
            Dim pFeatureClass As IFeatureClass
            Dim pFeatureLayer As IFeatureLayer
            Dim sLayerErrMsg As String

            ' This pass runs with updateValues False, so parameter values are checked but not
            ' altered by InternalValidate itself.
            pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            ' At this point bError only decides whether validation is repeated; it is reset before
            ' the real decision.
            If pMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bError = True
            End If
            pMessage = pMessages.GetMessage(0)
            ' This is the same fallback as in Validate: an invalid stream input is replaced with
            ' the configured "Stream" layer value.
            If pMessage.IsError() Then
                pParam = paramvalues.Element(0)
                pValue = m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", sLayerErrMsg)
                pNewValue = ApConfigGP.GPValueFromApLayer(sLayerErrMsg, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pNewValue, pParam)
                bError = True
            End If
            If bError Then
                pMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' Only the result of the last validation decides whether the run continues.
            bError = False
            pMessage = pMessages.GetMessage(0)
            If pMessage.IsError() Then
                message.AddError(2, "in_stream_features not defined properly.")
                bError = True
            End If
            If bError Then
                Exit Sub
            End If
            pInParam = paramvalues.Element(0)
            pInValue = m_gpUtilities.UnpackGPValue(pInParam)
            ' Fills pFeatureClass from the input value, though the variable is assigned again from
            ' the resolved layer further down.
            m_gpUtilities.DecodeFeatureLayer(pInValue, pFeatureClass, Nothing)
            pParam = paramvalues.Element(1)
            pStartValue = m_gpUtilities.UnpackGPValue(pParam)
            pParam = paramvalues.Element(2)
            pDropValue = m_gpUtilities.UnpackGPValue(pParam)
            ' Reloads the environment and configuration so the run uses the current document and
            ' project names.
            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
            m_ahdName = ApConfigGP.CheckAndCreateAHD(m_ahdName)
            m_apProgMgr = New ApProgWorkMgr
            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            pGPValueColl = New Hashtable
            pApLayers = New ApLayers
            ' Describes a layer tagged "Stream". FromNode and ToNode must exist, while FromElev
            ' and ToElev are created when absent.
            pApLayer = pApLayers.Create("Stream", True, ApLayerType.apLayerTypeFeature, ApLayerCreation.apCreationNone, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.apHasNone, ApHas.apHasNone, "", True)
            pApFields = pApLayer.Fields
            pApField = pApFields.Create("FromNode", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ToNode", ApFieldMustExist.apMustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("FromElev", ApFieldMustExist.apCreateIfNotExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("ToElev", ApFieldMustExist.apCreateIfNotExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pApFields.Add(pApField, pApField.TagName)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            ' Ties the "Stream" tag to the user's input value so the lookup below resolves the
            ' described layer against that input.
            pGPValueColl.Add(pApLayer.TagName, pInValue)
            pOutApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pGPValueColl, sErrMsg)
            ' Any non-empty error text from resolving the layer stops the run before the dataset
            ' is changed.
            If sErrMsg <> "" Then
                message.AddError(2, sErrMsg)
                Exit Sub
            End If
            If sErrMsg <> "" Then
                message.AddError(2, sErrMsg)
                Exit Sub
            End If
            pStreamLayer = pOutApLayers.GetApLayerByTagName("Stream")
            ' The resolved layer object is used as a feature layer, and its feature class is what
            ' the operation edits.
            pFeatureLayer = pStreamLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            ' The actual field names are looked up by tag, so datasets with different names still
            ' work as long as the configuration maps them.
            pFromNodeField = pStreamLayer.Fields.GetApFieldByTagName("FromNode")
            pToNodeField = pStreamLayer.Fields.GetApFieldByTagName("ToNode")
            pFromElevField = pStreamLayer.Fields.GetApFieldByTagName("FromElev")
            pToElevField = pStreamLayer.Fields.GetApFieldByTagName("ToElev")
            ' Start and drop values are passed as doubles through their text form. The cancel
            ' tracker and message list go to the operation, which reports failure through sErrMsg.
            ESRI.PRIREFEN.ApHydro.ArcHydroOp.AssignStreamSlope(pFeatureClass, pFromNodeField.Name, pToNodeField.Name, pFromElevField.Name, pToElevField.Name, CDbl(pStartValue.GetAsText()), CDbl(pDropValue.GetAsText()), trackcancel, message, sErrMsg)
            If sErrMsg <> "" Then
                message.AddError(2, sErrMsg)
                Exit Sub
            End If
            ' The configuration node is written back to the document only after the operation
            ' finished without error text.
            m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)
        Catch ex As Exception
            ' ToString includes the stack trace as well as the exception message.
            message.AddError(2, ex.ToString())
        End Try
    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim pFac As IGPFunctionFactory
            pFac = New AHGPFunctionFactory
            ' The name comes from the tool's own factory under the same name that the Name
            ' property returns.
            FullName = pFac.GetFunctionName("AssignStreamSlope")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter.
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            HelpFile = "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool reports itself licensed without checking anything.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            ' Returning Nothing leaves the framework's default dialog in use.
            Return Nothing
        End Get
    End Property
#End Region

End Class
