' Accumulates incremental time series values into a target time series table for subwatershed
' features, exposed as an ArcGIS geoprocessing tool. ParameterInfo reads the "ahdocument" and
' "ahprojectname" environment values, loads the Arc Hydro configuration and builds eight
' parameters in a fixed order. Validate and Execute address those parameters by position, so that
' order is a contract. When an error is reported on one of the first three inputs, both methods
' put the configured default layer for that tag into the parameter and validate again. Execute
' then maps each layer tag to its value, resolves the geodatabase layers, calls
' ArcHydroOp.AccumulateSCurve, saves the configuration node back to the document and adds the
' output table to the map.
Imports System
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.PRIREFEN.ArcHydroGPTools.ApConfigGP

Imports ApFramework9
Imports ApUniqueIDMgr
Imports ApUniqueIDMgrExt

Imports ESRI.PRIREFEN.ApHydro


Imports System.Collections


<ComClass("5bc52f57-30ea-4847-b6cf-975a3ac4bc40", "1707fc11-de24-41c5-bf5c-01981d3e58d1", "3dd997cf-c6df-4d55-980c-652553486fab"), _
ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHAccumulateSCurve")> _
Public Class AHAccumulateSCurve
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction

    ''' <summary>
    ''' Internal tool name; FullName also passes it as the key to
    ''' AHGPFunctionFactory.GetFunctionName.
    ''' </summary>
    Private Const m_Name As String = "AccumulateIncrementalTimeSeries"
    Private Const m_DisplayName As String = "Accumulate Incremental TimeSeries"
    Private m_metaDataFile As String = "AccumulateIncrementalTimeSeries_archydro.xml"
    ''' <summary>
    ''' Help topic returned by HelpContext; it is held as a Long while the property returns an
    ''' Integer, so the value is narrowed on return (60060006 fits in the Integer range).
    ''' </summary>
    Private m_helpContextID As Long = 60060006

    ''' <summary>
    ''' Created in the constructor and used only to read the "ahdocument" and "ahprojectname"
    ''' environment values.
    ''' </summary>
    Private m_geoProcessor As Geoprocessing.GeoProcessor
    ''' <summary>
    ''' Assigned in ParameterInfo; Validate and Execute call it without creating it, so
    ''' ParameterInfo has to run before either of them.
    ''' </summary>
    Private m_GPUtilities As Geoprocessing.IGPUtilities

    ''' <summary>
    ''' The document path, the project name and the node name returned by LoadXml are set in
    ''' ParameterInfo and set again in Execute; every GetApLayer lookup passes all three.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_configNodeName As String

    ''' <summary>
    ''' Created in ParameterInfo and again in Execute; the Finally block of Execute releases the COM
    ''' object and sets this field to Nothing.
    ''' </summary>
    Private m_apProgMgr As ApFramework9.ApProgWorkMgr

    ''' <summary>
    ''' Cached result of ParameterInfo, filled by Validate on its first call and passed to
    ''' InternalValidate as the parameter definitions.
    ''' </summary>
    Private m_parameters As IArray

    Public Sub New()
        m_geoProcessor = New Geoprocessing.GeoProcessor
    End Sub
    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return m_DisplayName
        End Get
    End Property

    ''' <summary>
    ''' Asks a new factory instance for the function name registered under m_Name and returns it
    ''' cast to IName.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements IGPFunction.FullName
        Get
            'creating new ArcHydro function factory
            Dim pAHGPFactory As ESRI.ArcGIS.Geoprocessing.IGPFunctionFactory
            pAHGPFactory = New AHGPFunctionFactory

            'returning an Arc Hydro AccumulateIncrementalTimeSeries function name
            Return CType(pAHGPFactory.GetFunctionName(m_Name), IName)


        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing leaves the renderer choice to the geoprocessing framework.
    ''' </summary>
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction.HelpFile
        Get
            Return "Arc_Hydro_toc.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile

        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing means no custom dialog class is supplied.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements IGPFunction.ParameterInfo
        Get
            ' Any exception while reading the configuration or building parameters makes the
            ' property return Nothing instead of raising.
            Try
                m_GPUtilities = New GPUtilities

                m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
                m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")
                'Check and create if project does not exist
                m_ahdName = CheckAndCreateAHD(m_ahdName)

                'creating a new ApWorkspaceManager
                m_apProgMgr = New ApFramework9.ApProgWorkMgr
                ' LoadXml returns the configuration node name that later lookups and the final
                ' SaveNode2File call use as their key.
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)

                Dim pDEParameter As IGPParameterEdit
                Dim pParameterArray As IArray
                Dim pApLayer As ApLayer
                Dim pName As String
                pParameterArray = New ESRI.ArcGIS.esriSystem.Array

                '---Input Params----'
                'Input Subwatershed Features
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "Subwatershed", pName)

                ' The input parameters pass an empty first argument; only the output parameter
                ' passes the pName variable from its GetApLayer call.
                pDEParameter = GetGPParameterFromApLayer( _
                "", _
                        pApLayer, "in_subwatershed_features", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                        esriGPParameterType.esriGPParameterTypeRequired)

                pParameterArray.Add(pDEParameter)

                'Input TimeSeries Value Table
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "TSTABLE", pName)

                pDEParameter = GetGPParameterFromApLayer( _
                "", _
                pApLayer, "in_timeseries_table", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                        esriGPParameterType.esriGPParameterTypeRequired)

                pParameterArray.Add(pDEParameter)



                'Input TimeSeries Type Table
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                 "TSTYPEINFO", pName)
                pDEParameter = GetGPParameterFromApLayer( _
                "", _
                        pApLayer, "in_tstype_table", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                        esriGPParameterType.esriGPParameterTypeRequired)

                pParameterArray.Add(pDEParameter)


                'Source TimeSeries Type ID
                pDEParameter = GetGPParameterLong(0, _
                         1, _
                             "tstypeid_source", "Source TS Type ID", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                        esriGPParameterType.esriGPParameterTypeRequired)
                pParameterArray.Add(pDEParameter)

                'Target TimeSeries Type ID
                pDEParameter = GetGPParameterLong(0, _
                        1, _
                            "tstypeid_target", "Target TS Type ID", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                        esriGPParameterType.esriGPParameterTypeRequired)
                pParameterArray.Add(pDEParameter)

                'Start Time
                pDEParameter = GetGPParameterDate( _
                    "start_time", _
                        "Starting Time [mm/dd/yyyy]", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                        esriGPParameterType.esriGPParameterTypeRequired)
                pParameterArray.Add(pDEParameter)

                'End Time
                pDEParameter = GetGPParameterDate( _
                    "end_time", _
                            "Ending Time [mm/dd/yyyy]", _
                        esriGPParameterDirection.esriGPParameterDirectionInput, _
                        esriGPParameterType.esriGPParameterTypeRequired)
                pParameterArray.Add(pDEParameter)



                '---Output Params----'
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                    "TSTARGET", pName)

                ' The output table parameter is added last, giving it index 7, which Validate and
                ' Execute read as paramvalues.Element(7).
                pDEParameter = GetGPParameterFromApLayer( _
                            pName, pApLayer, "out_timeseries_table", _
                        esriGPParameterDirection.esriGPParameterDirectionOutput, _
                        esriGPParameterType.esriGPParameterTypeRequired)

                pParameterArray.Add(pDEParameter)

                ' The order of the Add calls fixes the indices: 0 subwatershed, 1 series table, 2
                ' type table, 3 source ID, 4 target ID, 5 start, 6 end, 7 output.
                Return pParameterArray
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Validates the parameter values against m_parameters, repairs failing table inputs with
    ''' configured defaults, and, when no errors remain, updates the output parameter's fields.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
            ByVal updateValues As Boolean, _
            ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) _
            As ESRI.ArcGIS.Geodatabase.IGPMessages Implements IGPFunction.Validate
        Try

            ' The first call builds the parameters, which also sets m_GPUtilities, m_apProgMgr and
            ' the configuration names used below.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo

            End If

            Dim pGPMessages As IGPMessages
            ' Messages 0, 1 and 2 are read below as the results for the first three parameters,
            ' matching the order set in ParameterInfo.
            pGPMessages = m_GPUtilities.InternalValidate(m_parameters, _
                paramvalues, updateValues, True, envMgr)

            Dim bDirty As Boolean

            Dim pGPMessage As IGPMessage
            pGPMessage = pGPMessages.GetMessage(0)

            ' A failing subwatershed input is replaced by the configured "Subwatershed" layer,
            ' packed straight into the parameter passed in.
            If pGPMessage.IsError Then

                Dim pGPParameter As IGPParameter
                Dim pGPValue As IGPValue
                Dim pApLayer As ApLayer
                Dim pName As String
                pGPParameter = paramvalues.Element(0)
                pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter)


                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                     "Subwatershed", pName)

                Dim pNewGPValue As IGPValue
                pNewGPValue = GPValueFromApLayer(pName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter)

                bDirty = True
            End If

            pGPMessage = pGPMessages.GetMessage(1)

            ' The same replacement is done for the series table, using the "TSTABLE" configuration
            ' tag.
            If pGPMessage.IsError Then

                Dim pGPParameter As IGPParameter
                Dim pGPValue As IGPValue
                Dim pApLayer As ApLayer
                Dim pName As String
                pGPParameter = paramvalues.Element(1)
                pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter)


                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                     "TSTABLE", pName)

                Dim pNewGPValue As IGPValue
                pNewGPValue = GPValueFromApLayer(pName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter)

                bDirty = True
            End If

            pGPMessage = pGPMessages.GetMessage(2)

            ' The same replacement is done for the type table, using the "TSTYPEINFO"
            ' configuration tag.
            If pGPMessage.IsError Then

                Dim pGPParameter As IGPParameter
                Dim pGPValue As IGPValue
                Dim pApLayer As ApLayer
                Dim pName As String
                pGPParameter = paramvalues.Element(2)
                pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter)


                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                     "TSTYPEINFO", pName)

                Dim pNewGPValue As IGPValue
                pNewGPValue = GPValueFromApLayer(pName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter)

                bDirty = True
            End If

            ' Validation runs again only when a value was replaced, so the returned messages
            ' describe the values now in the parameters.
            If bDirty Then
                pGPMessages = m_GPUtilities.InternalValidate(m_parameters, _
                    paramvalues, updateValues, True, envMgr)
            End If

            ' The output fields are set only when no message reaches error severity.
            If pGPMessages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then


                Dim pApLayers As ApLayers

                Dim pApLayer As ApLayer
                Dim pApFields As ApFields



                ' A TSTARGET layer with four required fields is built here; GetApLayer is then
                ' called with its tag, "TSTARGET", and the layer it returns is what
                ' UpdateGPParameterWithFields receives.
                pApLayers = New ApLayers

                pApLayer = pApLayers.Create("TSTARGET", True)
                pApFields = pApLayer.Fields


                Dim pApField As ApField


                pApField = pApFields.Create("FEATUREID", ApFieldMustExist.Yes, esriFieldType.esriFieldTypeString)
                pApFields.Add(pApField, pApField.TagName)

                pApField = pApFields.Create("TSTYPEID", ApFieldMustExist.Yes, esriFieldType.esriFieldTypeString)
                pApFields.Add(pApField, pApField.TagName)

                pApField = pApFields.Create("TSDATETIME", ApFieldMustExist.Yes, esriFieldType.esriFieldTypeString)
                pApFields.Add(pApField, pApField.TagName)

                pApField = pApFields.Create("TSVALUE", ApFieldMustExist.Yes, esriFieldType.esriFieldTypeString)
                pApFields.Add(pApField, pApField.TagName)

                pApLayers.Add(pApLayer, pApLayer.TagName)


                'requesting base target layer from configuration file
                pApLayer = pApLayers.GetApLayerByTagName("TSTARGET")
                Dim pGPParameter As IGPParameter
                Dim pOutputGPValue As IGPValue

                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "")

                ' Index 7 is the output table parameter from ParameterInfo.
                pGPParameter = paramvalues.Element(7)
                pOutputGPValue = m_GPUtilities.UnpackGPValue(pGPParameter)

                Call UpdateGPParameterWithFields(pGPParameter, pApLayer)
            End If

            Return pGPMessages


        Catch ex As Exception
            ' Any exception during validation returns Nothing instead of a message set.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Runs the accumulation. It repeats the repair-and-revalidate steps of Validate, rebuilds the
    ''' layer definitions, resolves them to geodatabase layers and hands them to the framework
    ''' routine.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, _
                                        ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                        ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, _
                                        ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) _
                            Implements IGPFunction.Execute








        Try

            Dim pGPMessages As IGPMessages
            ' Validates with updateValues False, so values are checked without being altered by
            ' the validation itself.
            pGPMessages = m_GPUtilities.InternalValidate(m_parameters, _
                    paramvalues, False, False, envMgr)

            Dim bDirty As Boolean
            ' An error anywhere in the messages also forces the second validation pass, even when
            ' none of the first three inputs is repaired.
            If pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bDirty = True
            End If

            Dim pGPMessage As IGPMessage
            pGPMessage = pGPMessages.GetMessage(0)

            If pGPMessage.IsError Then

                Dim pGPParameter As IGPParameter
                Dim pGPValue As IGPValue
                Dim pApLayer As ApLayer
                Dim pName As String
                pGPParameter = paramvalues.Element(0)
                pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter)


                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                     "Subwatershed", pName)

                Dim pNewGPValue As IGPValue
                pNewGPValue = GPValueFromApLayer(pName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter)

                bDirty = True
            End If

            pGPMessage = pGPMessages.GetMessage(1)

            If pGPMessage.IsError Then

                Dim pGPParameter As IGPParameter
                Dim pGPValue As IGPValue
                Dim pApLayer As ApLayer
                Dim pName As String
                pGPParameter = paramvalues.Element(1)
                pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter)


                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                     "TSTABLE", pName)

                Dim pNewGPValue As IGPValue
                pNewGPValue = GPValueFromApLayer(pName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter)

                bDirty = True
            End If

            pGPMessage = pGPMessages.GetMessage(2)

            If pGPMessage.IsError Then

                Dim pGPParameter As IGPParameter
                Dim pGPValue As IGPValue
                Dim pApLayer As ApLayer
                Dim pName As String
                pGPParameter = paramvalues.Element(2)
                pGPValue = m_GPUtilities.UnpackGPValue(pGPParameter)


                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, _
                     "TSTYPEINFO", pName)

                Dim pNewGPValue As IGPValue
                pNewGPValue = GPValueFromApLayer(pName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_GPUtilities.PackGPValue(pNewGPValue, pGPParameter)

                bDirty = True
            End If

            If bDirty Then
                pGPMessages = m_GPUtilities.InternalValidate(m_parameters, _
                    paramvalues, False, False, envMgr)
            End If

            ' Any error left after the second pass ends execution here, before any data is read.
            If pGPMessages.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                Exit Sub
            End If


            'get the parameters
            Dim pGPParameter1 As IGPParameter
            ' Values are unpacked in the order ParameterInfo defined, from index 0 to index 7.
            pGPParameter1 = paramvalues.Element(0)
            Dim pInputSubwsGPValue As IGPValue
            pInputSubwsGPValue = m_GPUtilities.UnpackGPValue(pGPParameter1)

            Dim pGPParameter2 As IGPParameter
            pGPParameter2 = paramvalues.Element(1)
            Dim pInputTsTableGPValue As IGPValue
            pInputTsTableGPValue = m_GPUtilities.UnpackGPValue(pGPParameter2)

            Dim pGPParameter3 As IGPParameter
            pGPParameter3 = paramvalues.Element(2)
            Dim pInputTsTypeTableGPValue As IGPValue
            pInputTsTypeTableGPValue = m_GPUtilities.UnpackGPValue(pGPParameter3)

            Dim pGPParameter4 As IGPParameter
            pGPParameter4 = paramvalues.Element(3)
            Dim pInputSrcTsTypeIDGPValue As IGPValue
            pInputSrcTsTypeIDGPValue = m_GPUtilities.UnpackGPValue(pGPParameter4)

            Dim pGPParameter5 As IGPParameter
            pGPParameter5 = paramvalues.Element(4)
            Dim pInputTrgTsTypeIDGPValue As IGPValue
            pInputTrgTsTypeIDGPValue = m_GPUtilities.UnpackGPValue(pGPParameter5)

            Dim pGPParameter6 As IGPParameter
            pGPParameter6 = paramvalues.Element(5)
            Dim pInputStartTimeGPValue As IGPValue
            pInputStartTimeGPValue = m_GPUtilities.UnpackGPValue(pGPParameter6)

            Dim pGPParameter7 As IGPParameter
            pGPParameter7 = paramvalues.Element(6)
            Dim pInputEndTimeGPValue As IGPValue
            pInputEndTimeGPValue = m_GPUtilities.UnpackGPValue(pGPParameter7)


            'get the target
            Dim pGPParameter8 As IGPParameter
            pGPParameter8 = paramvalues.Element(7)
            Dim pOutputGPValue As IGPValue
            pOutputGPValue = m_GPUtilities.UnpackGPValue(pGPParameter8)


            'open the ahd/.xml file

            m_ahdName = m_geoProcessor.GetEnvironmentValue("ahdocument")
            m_ahProjName = m_geoProcessor.GetEnvironmentValue("ahprojectname")


            'creating a new ApWorkspaceManager
            m_apProgMgr = New ApFramework9.ApProgWorkMgr

            m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)


            Dim iDebug As Integer

            ' The manager's debug level is passed on to AccumulateSCurve.
            iDebug = m_apProgMgr.iProgDebug

            Dim pGPVCollection As Collections.Hashtable
            ' Maps each layer tag to the value the user gave for it;
            ' GetApLayersByGPValueCollection pairs these with the layers in pApLayers by tag.
            ' Hashtable.Add throws on a repeated key, so each tag is added once.
            pGPVCollection = New Collections.Hashtable

            Dim pOutApLayer As ApLayer
            Dim pOutApField As ApField
            Dim pOutApFields As ApFields



            Dim pApLayers As ApLayers


            pApLayers = New ApLayers
            pOutApLayer = pApLayers.Create("Subwatershed", True)
            pOutApFields = pOutApLayer.Fields


            ' Input fields are created with ApFieldMustExist.No.
            pOutApField = pOutApFields.Create("HydroID", ApFieldMustExist.No, esriFieldType.esriFieldTypeString)
            pOutApFields.Add(pOutApField, pOutApField.TagName)

            pApLayers.Add(pOutApLayer, pOutApLayer.TagName)
            pGPVCollection.Add(pOutApLayer.TagName, pInputSubwsGPValue)

            'memory time series target

            pOutApLayer = pApLayers.Create("TSTABLE", True)
            pOutApFields = pOutApLayer.Fields

            pOutApField = pOutApFields.Create("FEATUREID", ApFieldMustExist.No, esriFieldType.esriFieldTypeString)
            pOutApFields.Add(pOutApField, pOutApField.TagName)

            pOutApField = pOutApFields.Create("TSTYPEID", ApFieldMustExist.No, esriFieldType.esriFieldTypeString)
            pOutApFields.Add(pOutApField, pOutApField.TagName)

            pOutApField = pOutApFields.Create("TSDATETIME", ApFieldMustExist.No, esriFieldType.esriFieldTypeString)
            pOutApFields.Add(pOutApField, pOutApField.TagName)

            pOutApField = pOutApFields.Create("TSVALUE", ApFieldMustExist.No, esriFieldType.esriFieldTypeString)
            pOutApFields.Add(pOutApField, pOutApField.TagName)


            ' Unlike the other four series table fields, TSDATETIME_DBL is created with
            ' ApFieldMustExist.Yes.
            pOutApField = pOutApFields.Create("TSDATETIME_DBL", ApFieldMustExist.Yes, esriFieldType.esriFieldTypeString)
            pOutApFields.Add(pOutApField, pOutApField.TagName)


            pApLayers.Add(pOutApLayer, pOutApLayer.TagName)
            pGPVCollection.Add(pOutApLayer.TagName, pInputTsTableGPValue)


            'memory time series type target
            pOutApLayer = pApLayers.Create("TSTYPEINFO", True)
            pOutApFields = pOutApLayer.Fields


            pOutApField = pOutApFields.Create("TSTYPEID", ApFieldMustExist.No, esriFieldType.esriFieldTypeString)
            pOutApFields.Add(pOutApField, pOutApField.TagName)


            pOutApField = pOutApFields.Create("TSINTERVAL", ApFieldMustExist.No, esriFieldType.esriFieldTypeString)
            pOutApFields.Add(pOutApField, pOutApField.TagName)

            pOutApField = pOutApFields.Create("DATATYPE", ApFieldMustExist.No, esriFieldType.esriFieldTypeString)
            pOutApFields.Add(pOutApField, pOutApField.TagName)

            pApLayers.Add(pOutApLayer, pOutApLayer.TagName)
            pGPVCollection.Add(pOutApLayer.TagName, pInputTsTypeTableGPValue)

            'Redefining input target with fields
            pOutApLayer = pApLayers.Create("TSTARGET", False)
            pOutApFields = pOutApLayer.Fields

            pOutApField = pOutApFields.Create("FEATUREID", ApFieldMustExist.Yes, esriFieldType.esriFieldTypeString)
            pOutApFields.Add(pOutApField, pOutApField.TagName)


            pOutApField = pOutApFields.Create("TSTYPEID", ApFieldMustExist.Yes, esriFieldType.esriFieldTypeString)
            pOutApFields.Add(pOutApField, pOutApField.TagName)

            pOutApField = pOutApFields.Create("TSDATETIME", ApFieldMustExist.Yes, esriFieldType.esriFieldTypeString)
            pOutApFields.Add(pOutApField, pOutApField.TagName)

            pOutApField = pOutApFields.Create("TSVALUE", ApFieldMustExist.Yes, esriFieldType.esriFieldTypeString)
            pOutApFields.Add(pOutApField, pOutApField.TagName)

            pApLayers.Add(pOutApLayer, pOutApLayer.TagName)
            pGPVCollection.Add(pOutApLayer.TagName, pOutputGPValue)

            'getting GeoDbLayers
            Dim pGeoDbLayers As ApLayers
            Dim msg As String

            ' On failure the lookup reports through msg; any non-empty text is recorded as error
            ' code 2 and execution stops.
            pGeoDbLayers = GetApLayersByGPValueCollection( _
                m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, pGPVCollection, msg)
            If msg <> "" Then
                message.AddError(2, msg)
                Exit Sub
            End If

            Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar

            ' A status bar is passed only when ApProgMgrInMap exists; otherwise pStatusBar stays
            ' Nothing.
            If Not ApProgMgrInMap Is Nothing Then
                pStatusBar = ApProgMgrInMap.pStatusBar
            End If


            'calling framework functions
            ArcHydroOp.AccumulateSCurve(pGeoDbLayers, pInputStartTimeGPValue.GetAsText(), _
                pInputEndTimeGPValue.GetAsText(), _
                CInt(pInputSrcTsTypeIDGPValue.GetAsText()), CInt(pInputTrgTsTypeIDGPValue.GetAsText()), iDebug, _
               trackcancel, message, msg, pStatusBar)

            ' The routine reports failure through msg rather than by throwing, so the text is
            ' checked before the configuration is saved.
            If msg <> "" Then
                message.AddError(2, msg)
                Exit Sub
            End If


            'saving results to a file
            Call m_apProgMgr.pXMLMgr.SaveNode2File(m_ahdName, m_configNodeName)


            'AddOutputsToMap
            If m_GPUtilities.CanAddToMap AndAlso pOutputGPValue.IsEmpty = False Then

                pOutApLayer = pGeoDbLayers.GetApLayerByTagName("TSTARGET")

                'creating a parameter value in table format
                pOutputGPValue = m_GPUtilities.CreateParameterValue( _
                pOutApLayer.TargetLocation + "\" + pOutApLayer.Name, New DETableType, esriGPParameterDirection.esriGPParameterDirectionOutput)

                'packing value into input parameter and adding to the map with appropriate name
                m_GPUtilities.PackGPValue(pOutputGPValue, pGPParameter8)
                m_GPUtilities.AddToMap(pOutputGPValue, pOutApLayer.Name, False, Nothing)

                'passing the table name to the output
                pGPParameter8.Value.SetAsText( _
                    pOutApLayer.TargetLocation + "\" + pOutApLayer.Name)


            End If

        Catch ex As Exception
            ' An unexpected exception is reported with its full text as error code 2.
            message.AddError(2, ex.ToString)
        Finally
            ' Runs on every path, including each early Exit Sub, so the manager is always released
            ' and the field cleared.
            If Not m_apProgMgr Is Nothing Then
                Marshal.ReleaseComObject(m_apProgMgr)
                m_apProgMgr = Nothing
            End If
        End Try
    End Sub


End Class
