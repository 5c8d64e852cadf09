' Defines a geoprocessing tool that reads a subwatershed layer, a time series table and a time
' series type table, and writes a target time series table by calling ArcHydroOp.AccumulateSCurve
' with a start time, an end time and source and target type IDs. ParameterInfo builds eight
' parameters from the Arc Hydro project configuration, and it sets m_gpUtilities, m_apProgMgr,
' m_configNodeName and m_ahProjName, which Validate and Execute then share. Validate and Execute
' first run the framework's checks, then fill any failing input with the project's configured
' layer and check again. Execute reads m_gpUtilities and m_parameters, so ParameterInfo or
' Validate must run before it. Execute then maps each layer tag to its parameter value, resolves
' the datasets and runs the accumulation.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.GISXDE.Utils
Imports ESRI.PRIREFEN.GISXDE.ArcGISCommun
Imports ESRI.PRIREFEN.ApHydro
Imports ApFramework9


''' <summary>
''' The three ComClass GUIDs are the class, interface and event IDs that Visual Basic uses for COM
''' registration, and the ProgId is the name COM clients use. Changing any of them breaks existing
''' registrations.
''' </summary>
<ComClass("5bc52f57-30ea-4847-b6cf-975a3ac4bc40", "1707fc11-de24-41c5-bf5c-01981d3e58d1", "3dd997cf-c6df-4d55-980c-652553486fab")> _
<ProgId("ESRI.PRIREFEN.ArcHydroGPTools.AHAccumulateSCurve")> _
Public Class AHAccumulateSCurve
    Implements IGPFunction
    ''' <summary>
    ''' Returned by MetadataFile. It is a bare file name, so the framework finds it next to the
    ''' tool's registration and not through a full path.
    ''' </summary>
    Dim m_metaDataFile As String = "AccumulateIncrementalTimeSeries_archydro.xml"
    ''' <summary>
    ''' Stored as Long but returned through the Integer HelpContext property. The value is inside
    ''' Integer range, so the implicit narrowing succeeds.
    ''' </summary>
    Dim m_helpContextID As Long = 60060006
    Dim m_configNodeName As String
    Dim m_ahdName As String
    Dim m_apProgMgr As ApProgWorkMgr
    Dim m_ahProjName As String
    ''' <summary>
    ''' Created in the constructor. None of the methods shown here use it.
    ''' </summary>
    Dim m_geoProcessor As IGeoProcessor
    Dim m_gpUtilities As IGPUtilities
    ''' <summary>
    ''' Parameter definitions cached by Validate on its first call. Execute passes this array to
    ''' InternalValidate without rebuilding it.
    ''' </summary>
    Dim m_parameters As IArray

    Public Sub New()
        m_geoProcessor = New GeoProcessorClass
    End Sub

    Public ReadOnly Property Name() As String Implements IGPFunction.Name
        Get
            ' Must be the same string that FullName passes to the function factory, or the factory
            ' lookup will not resolve this tool.
            Return "AccumulateIncrementalTimeSeries"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction.DisplayName
        Get
            Return "Accumulate Incremental TimeSeries"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName Implements IGPFunction.FullName
        Get
            'Name of loaded function factory method
            Dim functionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            ' Asks a new factory instance for the name object that is registered under the tool's
            ' internal name, so the factory must know "AccumulateIncrementalTimeSeries".
            Return functionFactory.GetFunctionName("AccumulateIncrementalTimeSeries")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction.GetRenderer
        ' No custom renderer is supplied for any parameter, so outputs use the framework's default
        ' symbology.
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
        ' Licensing is not restricted, so the tool can run under any license level.
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction.DialogCLSID
        'Return Nothing for our function, since all user interaction is done
        'by the function's tool dialog which is registered with ArcCatalog
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction.ParameterInfo
        Get
            Dim sParamDesc As String
            Try
                ' Created once and then reused by Validate and Execute, which call it without a
                ' null check of their own.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                'm_apProgMgr is a session only variable.
                'if it is nothing, then pick up the arc hydro config file
                'for the current project opened in ArcMap.
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' No program manager was found in the open map, so a standalone manager loads the
                ' config file from the application folder, and its result becomes the config node
                ' name. In this branch m_ahProjName keeps whatever value it had before.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' A manager already exists in the map, so the project name is taken from the
                    ' active map's element name. GetApLayer then uses it to find the project's
                    ' configured layers.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'Create a new array - parameters added below
                Dim [paramarray] As IArray = New ESRI.ArcGIS.esriSystem.Array

                Dim pApLayer As ApLayer
                Dim pIGPParameter As IGPParameterEdit
                Dim pIGPParameterOut As IGPParameterEdit

                ' Parameter order is fixed: 0 subwatershed, 1 time series table, 2 type table, 3
                ' source ID, 4 target ID, 5 start, 6 end, 7 output. Validate and Execute read
                ' paramvalues.Element by these indexes, so reordering here breaks both methods.
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sParamDesc, True)
                pIGPParameter = GetGPParameterFromApLayer("", pApLayer, "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramarray].Add(pIGPParameter)

                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", sParamDesc, True)
                pIGPParameter = GetGPParameterFromApLayer("", pApLayer, "in_timeseries_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramarray].Add(pIGPParameter)

                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTYPEINFO", sParamDesc, True)
                pIGPParameter = GetGPParameterFromApLayer("", pApLayer, "in_tstype_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramarray].Add(pIGPParameter)

                ' Both type IDs are long-integer inputs. Execute later reads their text and
                ' converts it with CInt.
                pIGPParameter = GetGPParameterLong(0, 1, "tstypeid_source", "Source TS Type ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramarray].Add(pIGPParameter)

                pIGPParameter = GetGPParameterLong(0, 1, "tstypeid_target", "Target TS Type ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramarray].Add(pIGPParameter)

                ' The start and end times are date parameters. Execute passes them on to the
                ' accumulation routine as text, without parsing them.
                pIGPParameter = GetGPParameterDate("start_time", "Starting Time [mm/dd/yyyy]", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramarray].Add(pIGPParameter)

                pIGPParameter = GetGPParameterDate("end_time", "Ending Time [mm/dd/yyyy]", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramarray].Add(pIGPParameter)

                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTARGET", sParamDesc, True)
                ' Only the output parameter receives sParamDesc as its description. The three
                ' input parameters above are built with an empty description.
                pIGPParameterOut = GetGPParameterFromApLayer(sParamDesc, pApLayer, "out_timeseries_table", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                [paramarray].Add(pIGPParameterOut)

                Return [paramarray]

            Catch ex As Exception
                ' On any failure the property returns Nothing and not a partial array. The Finally
                ' block still runs before the method returns.
                Return Nothing
            Finally
                ' Runs on both the success and the failure path. It forces a collection and waits
                ' for finalizers so that unreferenced COM wrappers are finalized before the
                ' property returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction.Validate
        Try
            ' The definitions are built only on the first call. Later calls reuse the cached
            ' array, even if the map's project has changed since then.
            If Me.m_parameters Is Nothing Then Me.m_parameters = Me.ParameterInfo

            'PASS TO GP FOR BASIC CHECK
            Dim messages As IGPMessages = Me.m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            Dim msg As IGPMessage
            Dim bContinue As Boolean
            Dim pGPValue As IGPValue
            Dim pParam As IGPParameter
            Dim pGPValue2 As IGPValue
            Dim pApLayer As ApLayer
            Dim sParamDesc As String

            ' InternalValidate returns one message per parameter, in parameter order, so messages
            ' 0 to 2 belong to the three input datasets.
            msg = messages.GetMessage(0)
            If msg.IsError Then
                'overwriting default value: Subwatershed name
                pParam = paramvalues.Element(0)
                pGPValue2 = m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sParamDesc, True)
                pGPValue = GPValueFromApLayer(sParamDesc, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                bContinue = True
            End If

            ' The same fallback applies to the time series table. It uses the layer that the
            ' project configures under the TSTABLE tag.
            msg = messages.GetMessage(1)
            If msg.IsError Then
                'overwriting default value time series values
                pParam = paramvalues.Element(1)
                pGPValue2 = m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", sParamDesc, True)
                pGPValue = GPValueFromApLayer(sParamDesc, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                bContinue = True
            End If

            ' The same fallback applies to the time series type table. It uses the layer
            ' configured under TSTYPEINFO.
            msg = messages.GetMessage(2)
            If msg.IsError Then
                'overwriting default value time series type table
                pParam = paramvalues.Element(2)
                pGPValue2 = m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTYPEINFO", sParamDesc, True)
                pGPValue = GPValueFromApLayer(sParamDesc, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValue, pParam)
                bContinue = True
            End If

            ' A check runs again only when a default was packed in, so the returned messages
            ' reflect the replaced values and not the first failures.
            If bContinue Then
                'more validation of other parameters
                messages = Me.m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            End If

            'field info for the output table depends on the target layer.
            If messages.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                Dim pApLayerS As ApLayers
                Dim pApField As ApField
                Dim pFields As ApFields

                ' A local layer description lists the four fields that the output table must have.
                ' It exists only to find the configured TSTARGET layer and read its field names.
                pApLayerS = New ApLayers
                pApLayer = pApLayerS.Create("TSTARGET")
                '1.generate field info for the out table.
                pFields = pApLayer.Fields
                pApField = pFields.Create("FEATUREID", ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                pApField = pFields.Create("TSTYPEID", ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                pApField = pFields.Create("TSDATETIME", ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                pApField = pFields.Create("TSVALUE", ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                pApLayerS.Add(pApLayer, pApLayer.TagName)

                '2. get target layer
                pApLayer = pApLayerS.GetApLayerByTagName("TSTARGET")
                ' The configured target layer is looked up again by tag, with an empty
                ' description, so that its actual dataset and field mapping are returned.
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayer.TagName, "", True)

                '3. assign value to the specific domain or subtype
                Dim pGPParam As IGPParameter
                Dim pGPValueO As IGPValue

                ' Index 7 is the output table parameter. It is updated with the target layer's
                ' fields so that the dialog and downstream tools see the output schema.
                pGPParam = paramvalues.Element(7)
                pGPValueO = m_gpUtilities.UnpackGPValue(pGPParam)
                UpdateGPParameterWithFields(pGPParam, pApLayer)
            End If

            Return messages

        Catch ex As Exception
            ' On any exception Validate returns a message list holding the exception text as an error.
            Dim pErrMsgs As IGPMessages = New GPMessagesClass
            ' Any exception becomes a single error message with code 2, so the dialog shows the
            ' exception text and not a crash.
            pErrMsgs.AddError(2, ex.Message)
            Return pErrMsgs
        End Try
    End Function

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction.Execute
        Try

            ' Execute assumes that Validate already ran, because it uses m_gpUtilities and
            ' m_parameters without creating them. Both update flags are False, so this check does
            ' not alter the values.
            Dim msg As IGPMessages = Me.m_gpUtilities.InternalValidate(Me.m_parameters, paramvalues, False, False, envMgr)

            Dim bContinue As Boolean
            ' An error here also sets bContinue, which forces a second check after any defaults
            ' are packed in below.
            If msg.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                bContinue = True
            End If

            Dim pGPMsg As IGPMessage
            Dim pApLayer As ApLayer
            Dim sParamDesc As String
            Dim pParam As IGPParameter
            Dim pGPValueI As IGPValue
            Dim pGPValueO As IGPValue
            ' Each failing input gets the same fallback as in Validate: the project's configured
            ' dataset for that tag replaces the value before a final check.
            pGPMsg = msg.GetMessage(0)
            If pGPMsg.IsError Then
                pParam = paramvalues.Element(0)
                pGPValueO = m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "Subwatershed", sParamDesc, True)
                pGPValueI = GPValueFromApLayer(sParamDesc, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueI, pParam)
                bContinue = True
            End If

            pGPMsg = msg.GetMessage(1)
            If pGPMsg.IsError Then
                pParam = paramvalues.Element(1)
                pGPValueO = m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", sParamDesc, True)
                pGPValueI = GPValueFromApLayer(sParamDesc, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueI, pParam)
                bContinue = True
            End If

            pGPMsg = msg.GetMessage(2)
            If pGPMsg.IsError Then
                pParam = paramvalues.Element(2)
                pGPValueO = m_gpUtilities.UnpackGPValue(pParam)
                pApLayer = GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTYPEINFO", sParamDesc, True)
                pGPValueI = GPValueFromApLayer(sParamDesc, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                m_gpUtilities.PackGPValue(pGPValueI, pParam)
                bContinue = True
            End If

            If bContinue Then msg = Me.m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)

            ' If errors remain after the fallbacks, each error message is copied into the tool's
            ' output messages with its code and description, and the tool stops without touching
            ' any data.
            If msg.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                For iMsg As Integer = 0 To msg.Count - 1
                    pGPMsg = msg.GetMessage(iMsg)
                    If pGPMsg.IsError Then message.AddError(pGPMsg.ErrorCode, pGPMsg.Description)
                Next
                Exit Sub
            Else
                Dim pGPVInputSubwatershedName As IGPValue
                Dim pGPVInputTimeSeries As IGPValue
                Dim pGPVInputTSTypeTable As IGPValue
                Dim pGPVStartTime As IGPValue
                Dim pGPVEndTime As IGPValue
                Dim pGPVSourceTSTypeID As IGPValue
                Dim pGPVTargetTSTypeID As IGPValue
                Dim pGPVOutputTimeSeries As IGPValue
                Dim pGPParamO As IGPParameter

                ' Each value is unpacked by the fixed index set in ParameterInfo. Index 7 keeps
                ' its parameter object so the output path can be written back to it later.
                pParam = paramvalues.Element(0)
                pGPVInputSubwatershedName = m_gpUtilities.UnpackGPValue(pParam)

                pParam = paramvalues.Element(1)
                pGPVInputTimeSeries = m_gpUtilities.UnpackGPValue(pParam)

                pParam = paramvalues.Element(2)
                pGPVInputTSTypeTable = m_gpUtilities.UnpackGPValue(pParam)

                pParam = paramvalues.Element(3)
                pGPVSourceTSTypeID = m_gpUtilities.UnpackGPValue(pParam)

                pParam = paramvalues.Element(4)
                pGPVTargetTSTypeID = m_gpUtilities.UnpackGPValue(pParam)

                pParam = paramvalues.Element(5)
                pGPVStartTime = m_gpUtilities.UnpackGPValue(pParam)

                pParam = paramvalues.Element(6)
                pGPVEndTime = m_gpUtilities.UnpackGPValue(pParam)

                pGPParamO = paramvalues.Element(7)
                pGPVOutputTimeSeries = m_gpUtilities.UnpackGPValue(pGPParamO)

                '============================================================
                'Get ArcHydro project that is being analyzed
                '============================================================
                'here we are using a filename to an xml file so the new ArcHydro object knows how to get datasets
                m_apProgMgr = GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgWorkMgr
                    m_ahdName = ApConfig.appPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim iDebugmode As Integer
                ' The manager's debug level is read once and passed to the accumulation routine.
                iDebugmode = m_apProgMgr.iProgDebug
                '============================================================
                'Open data layers
                '============================================================

                'get target layer from arcmap if it is already there
                'assume project name is already given
                Dim pApLayerSC As ApLayers
                Dim pFields As ApFields
                Dim pApField As ApField
                ' Maps each layer tag to the parameter value the user supplied, so that
                ' GetApLayersByGPValueCollection can bind each described layer to its actual
                ' dataset.
                Dim collection As Hashtable
                collection = New Hashtable
                pApLayerSC = New ApLayers
                pApLayer = pApLayerSC.Create("Subwatershed")
                'construct feature class.
                pFields = pApLayer.Fields
                ' Input fields here are declared with MustNOTExist, while the output fields below
                ' are declared with MustExist.
                pApField = pFields.Create("HYDROID", ApFieldMustExist.MustNOTExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                pApLayerSC.Add(pApLayer, pApLayer.TagName)
                collection.Add(pApLayer.TagName, pGPVInputSubwatershedName)

                pApLayer = pApLayerSC.Create("TSTABLE")
                pFields = pApLayer.Fields
                pApField = pFields.Create("FEATUREID", ApFieldMustExist.MustNOTExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                pApField = pFields.Create("TSTYPEID", ApFieldMustExist.MustNOTExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                pApField = pFields.Create("TSDATETIME", ApFieldMustExist.MustNOTExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                pApField = pFields.Create("TSVALUE", ApFieldMustExist.MustNOTExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                ' This field is declared with MustExist, unlike the other four time series fields,
                ' which use MustNOTExist.
                pApField = pFields.Create("TSDATETIME_DBL", ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                pApLayerSC.Add(pApLayer, pApLayer.TagName)
                collection.Add(pApLayer.TagName, pGPVInputTimeSeries)

                pApLayer = pApLayerSC.Create("TSTYPEINFO")
                pFields = pApLayer.Fields
                pApField = pFields.Create("TSTYPEID", ApFieldMustExist.MustNOTExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                pApField = pFields.Create("TSINTERVAL", ApFieldMustExist.MustNOTExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                pApField = pFields.Create("DATATYPE", ApFieldMustExist.MustNOTExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)

                pApLayerSC.Add(pApLayer, pApLayer.TagName)
                collection.Add(pApLayer.TagName, pGPVInputTSTypeTable)

                ' The target is described as a table layer, created from a template, so the output
                ' can be built when it does not exist yet.
                pApLayer = pApLayerSC.Create("TSTARGET", False, ApLayerType.TableLayer, ApLayerCreation.CreateFeatureLayerFromMdBTemplate)
                pFields = pApLayer.Fields
                pApField = pFields.Create("FEATUREID", ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                pApField = pFields.Create("TSTYPEID", ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                pApField = pFields.Create("TSDATETIME", ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)
                pApField = pFields.Create("TSVALUE", ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString)
                pFields.Add(pApField, pApField.TagName)

                pApLayerSC.Add(pApLayer, pApLayer.TagName)
                collection.Add(pApLayer.TagName, pGPVOutputTimeSeries)

                Dim pApLayersOut As ApLayers
                Dim sMsg As String
                ' sMsg is never assigned before this call. In Visual Basic a Nothing string
                ' compares equal to "", so the check below only fails when the call sets a
                ' non-empty message.
                pApLayersOut = GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayerSC, collection, sMsg, Nothing)
                If sMsg <> "" Then
                    message.AddError(2, sMsg)
                    Exit Sub
                End If

                Dim pStatusBar As IStatusBar
                ' pStatusBar stays Nothing unless the map's program manager exposes a status bar.
                ' When it does, the status bar of the current m_apProgMgr is passed.
                If Not ApProgMgrInMap.pStatusBar Is Nothing Then pStatusBar = m_apProgMgr.pStatusBar

                ' The type IDs are converted with CInt from their text. Text that is not an
                ' integer, such as "abc", throws, and the Catch block reports it. The times are
                ' passed as their text form.
                Call ArcHydroOp.AccumulateSCurve(pApLayersOut, pGPVStartTime.GetAsText, pGPVEndTime.GetAsText, CInt(pGPVSourceTSTypeID.GetAsText), CInt(pGPVTargetTSTypeID.GetAsText), iDebugmode, trackcancel, message, sMsg, pStatusBar)

                ' The accumulation reports failure through sMsg and not through an exception. A
                ' non-empty message becomes error code 2, and the output is not added to the map.
                If sMsg <> "" Then
                    message.AddError(2, sMsg)
                    Exit Sub
                End If

                'add output to the map
                If m_gpUtilities.CanAddToMap AndAlso Not pGPVOutputTimeSeries.IsEmpty Then
                    pApLayer = pApLayersOut.GetApLayerByTagName("TSTARGET")
                    ' The output path joins the layer's target location and name with a backslash.
                    ' For example, location L and name N give L\N. This value is packed back into
                    ' parameter 7 so that it names the table that was actually written.
                    pGPVOutputTimeSeries = m_gpUtilities.CreateParameterValue(pApLayer.TargetLocation & "\" & pApLayer.Name, New DETableTypeClass, esriGPParameterDirection.esriGPParameterDirectionOutput)
                    m_gpUtilities.PackGPValue(pGPVOutputTimeSeries, pGPParamO)
                    m_gpUtilities.AddToMap(pGPVOutputTimeSeries, pApLayer.Name, False, Nothing)
                    ' Sets the parameter's text to the same full path, so the reported output
                    ' matches the table that was added to the map.
                    pGPParamO.Value.SetAsText(pApLayer.TargetLocation & "\" & pApLayer.Name)
                End If

                Exit Sub
            End If

        Catch ex As Exception
            ' ex.ToString is used here, while Validate uses ex.Message, so run-time failures
            ' include the exception type and stack trace.
            message.AddError(2, ex.ToString)
        Finally
        End Try
    End Sub

End Class
