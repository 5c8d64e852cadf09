' Defines a geoprocessing tool that passes a stream feature class, its node and elevation field
' names, and two whole-number settings to ArcHydroOp.AssignStreamSlope. ParameterInfo builds four
' parameters in a fixed order: the stream input from the configured "Stream" layer, a start
' elevation, a drop elevation, and a derived output. Validate and Execute both read parameters by
' that index. When the first validation message is an error, both methods replace the stream input
' with the configured layer and validate again. The program manager, config node name and project
' name are resolved in ParameterInfo and shared through fields, and Execute uses the utilities and
' parameter cache that ParameterInfo and Validate set up.
Imports System.Xml
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.ArcMapUI

Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' The COM class, interface and event GUIDs plus the ProgId register the class with COM, so the
''' geoprocessing framework can create it by ProgId.
''' </summary>
<ComClass("a0fc5ca9-e448-4a9f-a274-83942d2af3fa", "e36fa543-b6e5-4cd0-8c95-6fac6613cd60", "f6691f02-6d6e-4262-910b-b341bde56d66"), ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHAssignStreamSlope")> _
Public Class AHAssignStreamSlope
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

    ''' <summary>
    ''' Nothing is set up here; utilities, configuration and parameters are built lazily in
    ''' ParameterInfo.
    ''' </summary>
    Public Sub New()

    End Sub

#Region "IGPFunction Members"
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get

            ' This internal tool name must match the name passed to the function factory in
            ' FullName and the function name used for the config lookups in ParameterInfo.
            Return "AssignStreamSlope"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get

            Return "Assign Stream Slope"
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            ' The parameter order added below (stream input 0, start elevation 1, drop elevation
            ' 2, output 3) is relied on by index in Validate and Execute.
            Dim paramArr As ESRI.ArcGIS.esriSystem.IArray
            Try
                'Initialize utility object.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New ESRI.ArcGIS.Geoprocessing.GPUtilities


                ' Uses the program manager already attached to the map when there is one;
                ' otherwise loads ArcHydroTools.xml from the application path, and LoadXml
                ' supplies the config node name. Only the map branch sets m_ahProjName.
                m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApFramework9.ApProgWorkMgr
                    m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)


                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

                End If


                'Create Parameter Array
                paramArr = New ESRI.ArcGIS.esriSystem.Array

                ' in_stream_features
                Dim pStrName As String
                Dim pApStreamLayer As ApFramework9.ApLayer
                ' Looks up the layer tagged "Stream" in the configuration; its definition seeds
                ' the default for the first parameter.
                pApStreamLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", pStrName, True)


                Dim pParaStreamFeature As IGPParameterEdit
                pParaStreamFeature = ApConfigGPNoAHD.GetGPParameterFromApLayer("", pApStreamLayer, "in_stream_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)


                paramArr.Add(pParaStreamFeature)

                'number_start_elevation

                Dim lngstartelev As String
                ' A setting that is blank or not numeric falls back to 10000. For example, ""
                ' becomes 10000, "abc" becomes 10000, and "12000" is kept as it is.
                lngstartelev = m_apProgMgr.GetFunctionParam(m_configNodeName, "AssignStreamSlope", "StartElevation", "")
                lngstartelev = IIf(lngstartelev = "", 10000, lngstartelev)
                lngstartelev = IIf(IsNumeric(lngstartelev), lngstartelev, 10000)
                Dim lngdropelev As String
                ' The drop elevation follows the same fallback rule, with 10 as its default.
                lngdropelev = m_apProgMgr.GetFunctionParam(m_configNodeName, "AssignStreamSlope", "DropElevation", "")
                lngdropelev = IIf(lngdropelev = "", 10, lngdropelev)
                lngdropelev = IIf(IsNumeric(lngdropelev), lngdropelev, 10)

                'low limit 10000
                Dim iLongPointValue As IGPLong
                Dim pGPNumericDomain As IGPNumericDomain
                iLongPointValue = New GPLong
                ' CLng rounds a fractional setting, so "12000.7" becomes 12001.
                iLongPointValue.Value = CLng(lngstartelev)
                pGPNumericDomain = New GPNumericDomain
                ' The domain's inclusive lower bound is 10000. A configured 5000 still becomes the
                ' default value but lies outside the domain.
                pGPNumericDomain.LowLimit = 10000
                pGPNumericDomain.LowLimitInclusive = True
                ' The variable is reused for a new parameter object; the stream parameter added
                ' earlier stays in the array unchanged.
                pParaStreamFeature = New GPParameter
                With pParaStreamFeature
                    .Name = "number_start_elevation"
                    .DisplayName = "High number for starting elevation"
                    .DataType = New GPLongType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Value = CType(iLongPointValue, IGPValue)
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = CType(pGPNumericDomain, IGPDomain)
                End With

                paramArr.Add(pParaStreamFeature)
                'number_drop_elevation
                iLongPointValue = New GPLong
                iLongPointValue.Value = CLng(lngdropelev)
                pGPNumericDomain = New GPNumericDomain
                ' The drop elevation has an inclusive lower bound of 10, matching its default.
                pGPNumericDomain.LowLimit = 10
                pGPNumericDomain.LowLimitInclusive = True
                pParaStreamFeature = New GPParameter
                With pParaStreamFeature
                    .Name = "number_drop_elevation"
                    .DisplayName = "Elevation drop value"
                    .DataType = New GPLongType
                    .Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                    .Value = CType(iLongPointValue, IGPValue)
                    .ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                    .Domain = CType(pGPNumericDomain, IGPDomain)
                End With
                paramArr.Add(pParaStreamFeature)


                Dim pGPParameter As IGPParameterEdit
                ' The output parameter is derived, so its value and schema are filled in by
                ' Validate rather than by the user.
                pGPParameter = ApConfigGPNoAHD.GetGPParameterDerivedFeatureTypeClass("out_features", "Output FeatureClass")

                paramArr.Add(pGPParameter)

                Return paramArr

            Catch ex As Exception
                ' The exception text is kept so Validate can report why the parameters could not
                ' be built; returning Nothing is how Validate detects this failure.
                m_paramInfoError = ex.ToString
                Return Nothing
            Finally
                ' The forced collection and finalizer wait run on both the success and failure
                ' paths.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Builds and caches the parameters, validates the user's values, swaps in the configured
    ''' stream layer if the input is invalid, then adds the elevation fields to the output schema.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            'Initialize the parameters array.
            If m_parameters Is Nothing Then m_parameters = Me.ParameterInfo
            If m_parameters Is Nothing Then
                Dim errMessages As IGPMessages = New GPMessages
                errMessages.AddError(2, "Parameters could not be built: " & m_paramInfoError)
                Return errMessages
            End If

            'Check the input table.
            Dim valueTable As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'Refill the input stream features from the configured layer if they are invalid.
            Dim outputFeatureFound As Boolean = False
            ' The first message is treated as the stream input's status; errors on other
            ' parameters are not examined here.
            Dim msg As IGPMessage = valueTable.GetMessage(0)
            If msg.IsError Then
                Dim inputParam1 As IGPParameter = paramvalues.Element(0)
                Dim inputValue1 As IGPValue = m_gpUtilities.UnpackGPValue(inputParam1)
                Dim strStreamname As String
                Dim pApStreamLayer As ApFramework9.ApLayer
                pApStreamLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", strStreamname, True)
                Dim pGPValue As IGPValue
                pGPValue = ApConfigGPNoAHD.GPValueFromApLayer(strStreamname, pApStreamLayer, esriGPParameterDirection.esriGPParameterDirectionInput)

                ' Packing the configured layer's value overwrites whatever the user supplied in
                ' parameter 0.
                m_gpUtilities.PackGPValue(pGPValue, inputParam1)

                ' Despite its name, this flag records that the input was replaced, which is what
                ' triggers the second validation pass.
                outputFeatureFound = True

            End If

            If (outputFeatureFound) Then
                'we changed something, revalidated to flag any changed values
                valueTable = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            'Derived out-features fields
            If valueTable.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim pGPParam As IGPParameter = paramvalues.Element(0)
                Dim pValue As IGPValue = m_gpUtilities.UnpackGPValue(pGPParam)

                Dim pClone As IClone
                ' The clone is edited below, then packed into both the input and the output
                ' parameters.
                pClone = pValue
                Dim pGPValue As IGPValue
                pGPValue = pClone.Clone

                Dim pApStreamLayer As ApFramework9.ApLayer
                Dim strStreamname As String
                pApStreamLayer = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", strStreamname, True)

                'get Stream layer's elevation fields
                Dim pApField As ApFramework9.ApField
                Dim papBottomfield As ApFramework9.ApField
                ' Fields are resolved by their FROMELEV and TOELEV tags, so the actual field names
                ' come from the configuration.
                pApField = pApStreamLayer.Fields.GetApFieldByTagName("FROMELEV")
                papBottomfield = pApStreamLayer.Fields.GetApFieldByTagName("TOELEV")


                Dim pOutTable1 As IDETable
                ' When the value cannot be decoded as a data element table, the output schema is
                ' left untouched.
                pOutTable1 = m_gpUtilities.DecodeDETable(pGPValue)
                If Not pOutTable1 Is Nothing Then
                    Dim pOutBottomField, pOutTopField As IField
                    pOutBottomField = m_gpUtilities.FindField(pGPValue, pApField.Name)
                    pOutTopField = m_gpUtilities.FindField(pGPValue, papBottomfield.Name)


                    'add the elevation fields when they are missing
                    Dim pFields As IFieldsEdit
                    pFields = pOutTable1.Fields
                    ' Only missing fields are added, using the configured name and type. If the
                    ' table already has the FROMELEV field, for example, only the TOELEV field is
                    ' appended.
                    If pOutBottomField Is Nothing Then
                        Dim pFild As IFieldEdit
                        pFild = New Field
                        pFild.Name = pApField.Name
                        pFild.Type = pApField.FieldType
                        pFields.AddField(pFild)
                    End If
                    If pOutTopField Is Nothing Then
                        Dim pFild As IFieldEdit
                        pFild = New Field
                        pFild.Name = papBottomfield.Name
                        pFild.Type = papBottomfield.FieldType
                        pFields.AddField(pFild)
                    End If

                    ' The edited field collection is assigned back so the table carries the new
                    ' schema before it is packed.
                    pOutTable1.Fields = pFields
                    m_gpUtilities.PackGPValue(pGPValue, pGPParam)

                    Dim pOutputPara As IGPParameter
                    ' Element 3 is out_features, which receives the same value so the derived
                    ' output shows the elevation fields.
                    pOutputPara = paramvalues.Element(3)
                    m_gpUtilities.PackGPValue(pGPValue, pOutputPara)

                End If
            End If

            Return valueTable
        Catch ex As Exception
            ' Any exception during validation returns no messages at all.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Re-runs validation and the input refill, aborts if the stream input is still invalid, then
    ''' resolves the layer, its fields and the two numbers before calling
    ''' ArcHydroOp.AssignStreamSlope.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Try
            Dim outMessage As IGPMessages
            'Validate the parameters again for internal derived layers.
            outMessage = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)


            Dim msg As IGPMessage
            'Derived in_stream_features fields
            Dim pGPParam As IGPParameter
            Dim pValue, pGPValue As IGPValue
            Dim bFlag As Boolean
            ' At first, bFlag means "revalidate". It is set by an error on any parameter, or by
            ' the refill below.
            If outMessage.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bFlag = True
            End If
            msg = outMessage.GetMessage(0)
            ' Same refill rule as in Validate: a first-message error swaps in the configured
            ' stream layer.
            If (msg.IsError) Then
                pGPParam = paramvalues.Element(0)
                pValue = m_gpUtilities.UnpackGPValue(pGPParam)

                Dim pApStreamLayer1 As ApFramework9.ApLayer
                Dim strStreamname As String
                pApStreamLayer1 = ApConfigGPNoAHD.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Stream", strStreamname, True)
                pGPValue = ApConfigGPNoAHD.GPValueFromApLayer(strStreamname, pApStreamLayer1, esriGPParameterDirection.esriGPParameterDirectionInput)

                m_gpUtilities.PackGPValue(pGPValue, pGPParam)

                bFlag = True

            End If


            If bFlag Then
                outMessage = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            End If
            ' From here on, bFlag means "stop". It is set only if the stream input is still an
            ' error after the refill.
            bFlag = False

            'revalidate the input field name after possible re fill the input layer try to keep the field name for user

            msg = outMessage.GetMessage(0)
            If (msg.IsError) Then

                message.AddError(2, "in_stream_features not defined properly.")

                bFlag = True
            End If

            If bFlag Then
                Exit Sub
            End If

            'Open input Table
            Dim pGPParamInput As IGPParameter
            Dim inputValue1, inputValue2, inputValue3 As IGPValue
            pGPParamInput = CType(paramvalues.Element(0), IGPParameter)
            inputValue1 = m_gpUtilities.UnpackGPValue(pGPParamInput)
            Dim pInputFC As IFeatureClass
            ' This decoded feature class is replaced later by the one from the resolved layer.
            m_gpUtilities.DecodeFeatureLayer(inputValue1, pInputFC, Nothing)

            ' Elements 1 and 2 hold the start elevation and drop elevation values.
            pGPParamInput = CType(paramvalues.Element(1), IGPParameter)
            inputValue2 = m_gpUtilities.UnpackGPValue(pGPParamInput)


            pGPParamInput = CType(paramvalues.Element(2), IGPParameter)
            inputValue3 = m_gpUtilities.UnpackGPValue(pGPParamInput)

            ' The program manager is resolved again in the same way as in ParameterInfo,
            ' refreshing the shared manager, node name and project name.
            m_apProgMgr = ApConfigGPNoAHD.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                m_ahdName = ApConfig.appPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pApLayers As ApFramework9.ApLayers
            Dim pApStreamLayer As ApFramework9.ApLayer
            Dim pStrname As String
            Dim pHashtable As System.Collections.Hashtable
            pHashtable = New Hashtable
            pApLayers = New ApFramework9.ApLayers
            Dim pApFlowField, pApNodeH, pApNodeL, pApNextField, papbottomField, papTopField As ApFramework9.ApField
            Dim pApFields As ApFramework9.ApFields
            ' Builds a template "Stream" layer with tagged FROMNODE and TONODE fields marked
            ' must-create, and FROMELEV and TOELEV fields marked not used.
            pApStreamLayer = pApLayers.Create("Stream", True, ApFramework9.ApLayerType.apGeoFeatureLayer, ApFramework9.ApLayerCreation.apLcNew, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple)
            pApFields = pApStreamLayer.Fields
            pApNodeH = pApFields.Create("FROMNODE", ApFramework9.ApFieldMustExist.apFmMustCreate, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, Nothing, Nothing, Nothing, 1)

            pApFields.Add(pApNodeH, pApNodeH.TagName)
            pApNodeL = pApFields.Create("TONODE", ApFramework9.ApFieldMustExist.apFmMustCreate, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, Nothing, Nothing, 1)
            pApFields.Add(pApNodeL, pApNodeL.TagName)

            papbottomField = pApFields.Create("FROMELEV", ApFramework9.ApFieldMustExist.apFmNotUsed, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, Nothing, Nothing, 1)
            pApFields.Add(papbottomField, papbottomField.TagName)
            papTopField = pApFields.Create("TOELEV", ApFramework9.ApFieldMustExist.apFmNotUsed, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, Nothing, Nothing, 1)
            pApFields.Add(papTopField, papTopField.TagName)

            pApLayers.Add(pApStreamLayer, pApStreamLayer.TagName)
            ' The hashtable maps the layer tag "Stream" to the user's input value, so the template
            ' can be matched to that data.
            pHashtable.Add(pApStreamLayer.TagName, inputValue1)

            ' Returns the resolved layer collection. A non-empty pStrname reports a resolution
            ' error and stops the run.
            pApLayers = ApConfigGPNoAHD.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pHashtable, pStrname, Nothing)

            If pStrname <> "" Then
                message.AddError(2, pStrname)
                Exit Sub
            End If

            If pStrname <> "" Then
                message.AddError(2, pStrname)
                Exit Sub
            End If
            'get Stream layer's feature class
            pApStreamLayer = pApLayers.GetApLayerByTagName("Stream")

            Dim pFeatureLayer As IFeatureLayer
            pFeatureLayer = CType(pApStreamLayer.pLayer, IFeatureLayer)
            ' The feature class now comes from the resolved layer and overrides the one decoded
            ' from parameter 0.
            pInputFC = pFeatureLayer.FeatureClass

            'get Stream layer's node and elevation fields
            pApFlowField = pApStreamLayer.Fields.GetApFieldByTagName("FROMNODE")
            pApNextField = pApStreamLayer.Fields.GetApFieldByTagName("TONODE")
            papbottomField = pApStreamLayer.Fields.GetApFieldByTagName("FROMELEV")
            papTopField = pApStreamLayer.Fields.GetApFieldByTagName("TOELEV")


            ' Both numbers are converted from their text form, so "10000" becomes 10000.0. A
            ' non-empty pStrname afterwards is reported as an error.
            ArcHydroOp.AssignStreamSlope(pInputFC, pApFlowField.Name, pApNextField.Name, papbottomField.Name, papTopField.Name, CDbl(inputValue2.GetAsText), CDbl(inputValue3.GetAsText), trackcancel, message, pStrname)
            If pStrname <> "" Then
                message.AddError(2, pStrname)
                Exit Sub
            End If

            Exit Sub

        Catch ex As Exception
            ' Any exception is reported as an error message carrying the full exception text.
            message.AddError(2, ex.ToString)
        Finally
        End Try

    End Sub

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            Dim factoryName As IGPFunctionFactory = New AHGPFunctionFactory
            ' The name must match the Name property so the factory returns this tool's function
            ' name.
            Return factoryName.GetFunctionName("AssignStreamSlope")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer

        ' No custom renderer is supplied for any parameter.
        Return Nothing

    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            ' The Long help ID is converted to Integer; 60030002 fits within that range.
            Return CInt(m_helpContextID)
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        ' The tool always reports itself as licensed.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            'this function does not have a dialog
            Return Nothing
        End Get
    End Property

#End Region

#Region "Members"
    ''' <summary>
    ''' This metadata file name is returned by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "AssignStreamSlope_archydro.xml"
    Private m_helpContextID As Long = 60030002

    'Geoprocessor and utilities object.
    Private m_geoProcessor As ESRI.ArcGIS.Geoprocessing.IGeoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Created on the first ParameterInfo call and reused by Validate and Execute.
    ''' </summary>
    Private m_gpUtilities As ESRI.ArcGIS.Geoprocessing.IGPUtilities
    ''' <summary>
    ''' Cached parameter definitions, filled once by Validate and used by Execute's validation.
    ''' </summary>
    Private m_parameters As ESRI.ArcGIS.esriSystem.IArray
    ''' <summary>
    ''' The node name is set by LoadXml when no manager exists in the map; otherwise it keeps its
    ''' earlier value.
    ''' </summary>
    Private m_configNodeName As String
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr
    Private m_ahdName As String
    ''' <summary>
    ''' The project name is set only when the program manager comes from the map.
    ''' </summary>
    Private m_ahProjName As String
    ''' <summary>
    ''' Holds the exception text from a failed ParameterInfo so Validate can report it.
    ''' </summary>
    Private m_paramInfoError As String


#End Region

End Class
