' Defines a geoprocessing tool that exports time series records from an Arc Hydro point feature
' class, time series table and variable definition table to a DSS file, optionally with a gage
' file. ParameterInfo builds the nine parameters and records each one's position in index fields,
' which UpdateParameters and Execute then use to read values from the parameter array. Validate
' caches the parameter definitions, lets UpdateParameters fill the time series type list from the
' chosen variable definition table, and runs the framework's internal validation. Execute reloads
' the configuration, resolves the three inputs against their required fields, reads variable and
' unit mappings from configuration, hands everything to ArcHydroOp.ExportToDSS and reports the
' outcome through a derived boolean output.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.ApHydro

''' <summary>
''' Implements the geoprocessing function contract; the private IGPFunction_ members further down
''' forward to the public IGPFunction2 members.
''' </summary>
Public Class AHExportToDSS
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

#Region "Class Member Variables"
    ''' <summary>
    ''' Created on first use in ParameterInfo; Validate, UpdateParameters and Execute all call
    ''' through it, so ParameterInfo has to run before any of them.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Cached parameter definitions, filled by Validate or IGPFunction_ParameterInfo and passed to
    ''' InternalValidate as the schema that incoming values are checked against.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "ExportToDSS_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext as the topic id within the help file named by HelpFile.
    ''' </summary>
    Private m_helpContextID As Long = 60060301
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Supplies configuration; taken from the current map when one is found there, otherwise loaded
    ''' from ArcHydroTools.xml in the application folder, and replaced on every ParameterInfo and
    ''' Execute call.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Starts as Nothing, is passed to GetProgMgrInMap, and is set from LoadXml only when the
    ''' manager has to be loaded from file.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of the parameters in the array built by ParameterInfo, zero until that property
    ''' runs; they must match the order of the Add calls there, because UpdateParameters and Execute
    ''' fetch values only through them.
    ''' </summary>
    Private m_tsLayerIndex As Integer
    Private m_tsTableIndex As Integer
    Private m_tsTypeTableIndex As Integer
    Private m_tsTypeIDIndex As Integer
    Private m_startTimeIndex As Integer
    Private m_endTimeIndex As Integer
    Private m_dssFileIndex As Integer
    Private m_generateGageFileIndex As Integer
    Private m_outputCompleteIndex As Integer

#End Region

#Region "IGPFunction2 Members"

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Name = "ExportToDSS"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            DisplayName = "Export to DSS"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            ' Looks up the name object for this tool through the toolbox's function factory, using
            ' the same string that Name returns.
            Dim pFact As IGPFunctionFactory = New AHGPFunctionFactory
            FullName = pFact.GetFunctionName("ExportToDSS")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        GetRenderer = Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            HelpContext = m_helpContextID
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            HelpFile = "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        IsLicensed = True
    End Function

    'name of the file containing the tool's metadata
    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            MetadataFile = m_metaDataFile
        End Get
    End Property

    ''' <summary>
    ''' Returning Nothing means the standard tool dialog is used.
    ''' </summary>
    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            DialogCLSID = Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            ' Each read builds a fresh array of new parameter objects, so callers that need a
            ' stable set keep their own copy, as Validate does in m_parameters.
            Try
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass
                ' The map-bound manager is preferred; when found, the project name is taken from
                ' the map element so the layer lookups below resolve against the map.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' No map-bound manager: the tool configuration is loaded from the XML file in the
                ' application folder, which also yields the node name used by later lookups.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim arrParameters As IArray = New ESRI.ArcGIS.esriSystem.Array


                Dim pParam As IGPParameterEdit3 = New GPParameter
                Dim pParamF As IGPParameterEdit3 = New GPParameter

                Dim pApLayer As ApLayer
                Dim sError As String


                'input feature layer
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSLAYER", sError, True, ApLayer.ApLayerType.eTmSeriesFeatureClass, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.eNone, ApLayer.ApHas.eNone, Nothing)

                ' The layer configured under the TSLAYER tag supplies the default for required
                ' input parameter 0.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_timeseries_features", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                arrParameters.Add(pParam)
                m_tsLayerIndex = 0

                'input table
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "TSTABLE", sError, True, ApLayer.ApLayerType.eTmSeriesFeatureClass, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.eNone, ApLayer.ApHas.eNone, Nothing)
                ' The TSTABLE tag is looked up with the same layer type and geometry arguments as
                ' the feature layer before being turned into parameter 1.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_timeseries_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                arrParameters.Add(pParam)
                m_tsTableIndex = 1

                'Variable Table
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "VariableDefinition", sError, True, ApLayer.ApLayerType.eTmSeriesFeatureClass, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.eNone, ApLayer.ApHas.eNone, Nothing)
                ' Parameter 2; whenever its value changes, UpdateParameters rebuilds the choice
                ' list of the type id parameter from this table.
                pParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_variabledefinition_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                arrParameters.Add(pParam)
                m_tsTypeTableIndex = 2

                'Time Series Type ID, value from domain list in the VariableDefinition_ID field of VariableDefinitions
                'The domain list is updated once the table is selected
                pParam = ApConfigGP.GetGPParameterStringDomain(ApConfigGP.ReturnStringDomain(New String() {""}), "", "tstype_id", "Time Series Type ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                arrParameters.Add(pParam)
                m_tsTypeIDIndex = 3

                'in start time:
                pParam = ApConfigGP.GetGPParameterDate("start_time", "Starting Time [mm/dd/yyyy]", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                arrParameters.Add(pParam)
                m_startTimeIndex = 4

                'in end time:
                pParam = ApConfigGP.GetGPParameterDate("end_time", "Ending Time [mm/dd/yyyy]", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                arrParameters.Add(pParam)
                m_endTimeIndex = 5

                'out DSS file
                Dim pDomain As IGPFileDomain = New GPFileDomain
                ' The file domain limits the output path to the .dss extension.
                pDomain.AddType("dss")
                pParamF = ApConfigGP.GetGPParameterFile(pDomain, "", "dssfile_for_export", "DSS File for Export", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)

                arrParameters.Add(pParamF)
                m_dssFileIndex = 6

                'in generate gage file flag boolean domain
                pParam = ApConfigGP.GetGPParameterBoolean(ApConfigGP.ReturnBooleanDomain("GAGEFILE_YES", "GAGEFILE_NO"), False, "gagefile_yes", "Generate Gage File", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)

                ' Optional and defaulting to False; Execute treats an empty value the same as
                ' False.
                arrParameters.Add(pParam)
                m_generateGageFileIndex = 7

                'Out Complete is complete?
                pParamF = ApConfigGP.GetGPParameterBoolean(Nothing, False, "out_complete", "Output Complete", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeDerived)
                arrParameters.Add(pParamF)
                m_outputCompleteIndex = 8

                Return arrParameters

            Catch ex As Exception
                ' On failure the error is only logged and the Get falls through to return Nothing,
                ' leaving any index fields not yet reached at their earlier values.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs on every path, including after the Return above, forcing a full collection
                ' and waiting for pending finalizers.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Try
            ' Definitions are fetched once and reused on later validations; this first fetch also
            ' ensures m_gpUtilities and the index fields are set before UpdateParameters uses
            ' them.
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If
            ' Values are adjusted before the internal check so that InternalValidate sees the
            ' refreshed type id domain.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If
            ' InternalValidate checks the values against the cached definitions; UpdateMessages
            ' then gets a chance to add to the same message set.
            Dim pMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, pMessages)
            Return pMessages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' Any exception becomes a single error message returned to the framework instead of
            ' propagating.
            Dim errMsgs As IGPMessages = New GPMessagesClass
            errMsgs.AddError(2, ex.Message)
            Return errMsgs
        End Try
    End Function

    ''' <summary>
    ''' Only the time series type id parameter is changed here: its list of choices is rebuilt from
    ''' the selected variable definition table.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        ' Declared outside Try so the Finally block can release the cursor whatever path is taken.
        Dim pCursor As ICursor = Nothing
        Try
            Dim pParam As IGPParameter
            Dim pGPValue As IGPValue
            Dim pTable As ITable = Nothing
            Dim pRow As IRow = Nothing

            'try populating tstype_id param with domain list from variable definition table
            pParam = paramvalues.Element(m_tsTypeTableIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pParam)
            ' HasBeenValidated is false when the table parameter changed since the last
            ' validation, so the table is read only then rather than on every pass.
            If Not pParam.HasBeenValidated Then
                Dim pParamID As IGPParameterEdit3 = paramvalues.Element(m_tsTypeIDIndex)
                Dim pGPValueID As IGPValue = m_gpUtilities.UnpackGPValue(pParamID)
                ' Built empty; if anything in the inner Try fails, the empty Catch leaves it empty
                ' and the parameter keeps its previous domain.
                Dim pCodeValDomain As IGPCodedValueDomain = New GPCodedValueDomain
                Try
                    Dim pQueryFilter As IQueryFilter = Nothing
                    'Define projectDB table and set it to worktable
                    m_gpUtilities.DecodeTableView(pGPValue, pTable, pQueryFilter)

                    ' Codes come from HYDROID and display names from VARNAME, the same fields
                    ' Execute requires on this table.
                    Dim sValueItem As String = "VARNAME"
                    Dim sCodeItem As String = "HYDROID"

                    Dim iValField As Integer
                    Dim iCodeField As Integer
                    Dim sValue As Object
                    Dim sCode As Object

                    If Not pTable Is Nothing Then
                        'check the key items exist
                        iValField = pTable.FindField(sValueItem)
                        iCodeField = pTable.FindField(sCodeItem)

                        If iCodeField > 0 And iValField > 0 Then

                            'Create cursor for the selected(in input) feature set.
                            pCursor = pTable.Search(Nothing, False)
                            pRow = pCursor.NextRow
                            While Not pRow Is Nothing
                                sValue = pRow.Value(iValField)
                                sCode = pRow.Value(iCodeField)
                                ' Rows missing either value are skipped; for example HYDROID 12
                                ' with VARNAME Flow adds code "12" whose display name is
                                ' "12-Flow".
                                If Not IsDBNull(sValue) And Not IsDBNull(sCode) Then
                                    pCodeValDomain.AddStringCode(CStr(sCode), CStr(sCode & "-" & sValue))
                                End If
                                pRow = pCursor.NextRow
                            End While
                        End If

                    End If

                    ' Released and cleared here so the Finally block does not release the same
                    ' cursor a second time.
                    If (Not pCursor Is Nothing) Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If

                Catch
                End Try

                ' Only a non-empty list replaces the domain; the first code read becomes the
                ' current value, so with codes 12 then 15 the parameter is set to 12.
                If pCodeValDomain.CodeCount > 0 Then
                    pParamID.Domain = pCodeValDomain
                    pGPValueID.SetAsText(pCodeValDomain.Value(0).GetAsText)
                    ' Writes the edited value back into the parameter held in the array.
                    m_gpUtilities.PackGPValue(pGPValueID, pParamID)
                End If
            End If
            Return

        Catch ex As Exception
            ' Errors are only logged; the parameter array keeps whatever changes were made before
            ' the failure.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        Finally
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Sub

    'this routine is called after updating, can be used as last minute checking
    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Returns early when validation already found an error; no further checks are made on
            ' either path.
            If Messages.IsError() Then
                Exit Sub
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    'This is the main routine for the tool
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            ' Checks the values against m_parameters without updating them, so Validate must
            ' already have filled that cache.
            Dim pMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, False, False, envMgr)
            Dim eMaxSeverity As esriGPMessageSeverity = pMessages.MaxSeverity

            ' Configuration is reloaded here rather than reused from ParameterInfo, with the same
            ' map-first fallback to the XML file.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim iVerbose As Integer
            ' Debug level from the basic configuration, passed unchanged to the export.
            iVerbose = ApConfigBasic.progDebugLevel


            'get the parameter values
            Dim ipValueTSLayer As IGPValue
            Dim pParam As IGPParameter
            ' Each value is pulled by the index recorded in ParameterInfo, so the two must stay in
            ' step.
            pParam = paramvalues.Element(m_tsLayerIndex)
            ipValueTSLayer = m_gpUtilities.UnpackGPValue(pParam)

            Dim ipValueTSTable As IGPValue
            pParam = paramvalues.Element(m_tsTableIndex)
            ipValueTSTable = m_gpUtilities.UnpackGPValue(pParam)

            Dim ipValueTSTypesTable As IGPValue
            pParam = paramvalues.Element(m_tsTypeTableIndex)
            ipValueTSTypesTable = m_gpUtilities.UnpackGPValue(pParam)

            Dim ipValueTSTypesID As IGPValue
            pParam = paramvalues.Element(m_tsTypeIDIndex)
            ipValueTSTypesID = m_gpUtilities.UnpackGPValue(pParam)

            Dim ipValueStartTime As IGPValue
            pParam = paramvalues.Element(m_startTimeIndex)
            ipValueStartTime = m_gpUtilities.UnpackGPValue(pParam)

            Dim ipValueEndTime As IGPValue
            pParam = paramvalues.Element(m_endTimeIndex)
            ipValueEndTime = m_gpUtilities.UnpackGPValue(pParam)

            Dim ipValueDSSExportFile As IGPValue
            pParam = paramvalues.Element(m_dssFileIndex)
            ipValueDSSExportFile = m_gpUtilities.UnpackGPValue(pParam)

            Dim ipValueGenerateGageFile As IGPValue
            pParam = paramvalues.Element(m_generateGageFileIndex)
            ipValueGenerateGageFile = m_gpUtilities.UnpackGPValue(pParam)

            Dim bGagefile As Boolean
            'Get all the project layers so they can be checked

            Dim pAplayers As ApLayers
            Dim pApLayer As ApLayer
            Dim pApField As ApField
            Dim pHshGPValue As Hashtable
            ' Maps each layer's tag name to its GP value so GetApLayersByGPValueCollection can
            ' pair each descriptor with the user's input.
            pHshGPValue = New Hashtable

            pAplayers = New ApLayers
            ' Descriptor for the point feature layer: HYDROID must exist while NAME may be absent,
            ' a case reported back through sMsg rather than as an error.
            pApLayer = pAplayers.Create("TSLAYER", True)
            With pApLayer.Fields
                pApField = .Create("NAME", ApField.ApFieldMustExist.eMayExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("HYDROID", ApField.ApFieldMustExist.eMustExist)
                .Add(pApField, pApField.TagName)
            End With
            pAplayers.Add(pApLayer, pApLayer.TagName)
            'add GPValue to Hashtable with hashtable's key is the same as applayer.Tagname
            pHshGPValue.Add(pApLayer.TagName, ipValueTSLayer)

            ' The time series table must have feature id, variable id, time and value fields.
            pApLayer = pAplayers.Create("TSTABLE", True)
            With pApLayer.Fields
                pApField = .Create("FEATUREID", ApField.ApFieldMustExist.eMustExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("VARID", ApField.ApFieldMustExist.eMustExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("TSTIME", ApField.ApFieldMustExist.eMustExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("TSVALUE", ApField.ApFieldMustExist.eMustExist)
                .Add(pApField, pApField.TagName)

            End With
            pAplayers.Add(pApLayer, pApLayer.TagName)
            'add GPValue to Hashtable with hashtable's key is the same as applayer.Tagname
            pHshGPValue.Add(pApLayer.TagName, ipValueTSTable)

            'variable definitions table 
            pApLayer = pAplayers.Create("VariableDefinition", True)
            ' The variable definition table must carry id, name, time step, time units, data type,
            ' regularity flag and variable units fields.
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.eMustExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("VARNAME", ApField.ApFieldMustExist.eMustExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("TIMESTEP", ApField.ApFieldMustExist.eMustExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("TIMEUNITS", ApField.ApFieldMustExist.eMustExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("DATATYPE", ApField.ApFieldMustExist.eMustExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("ISREGULAR", ApField.ApFieldMustExist.eMustExist)
                .Add(pApField, pApField.TagName)

                pApField = .Create("VARUNITS", ApField.ApFieldMustExist.eMustExist)
                .Add(pApField, pApField.TagName)
            End With
            pAplayers.Add(pApLayer, pApLayer.TagName)
            'add GPValue to Hashtable with hashtable's key is the same as applayer.Tagname
            pHshGPValue.Add(pApLayer.TagName, ipValueTSTypesTable)

            Dim sErrorMsg As String
            Dim sMsg As String
            Dim pSpatialRef As ISpatialReference = Nothing
            ' Resolves the three descriptors against the supplied values and the configuration,
            ' checking field presence; a non-empty sErrorMsg stops the tool, while sMsg carries
            ' non-fatal notes.
            Dim pApLayersInput As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pAplayers, pHshGPValue, sErrorMsg, pSpatialRef, sMsg, False)
            If sErrorMsg <> "" Then
                message.AddError(2, sErrorMsg)
                Exit Sub
            Else
                ' A missing NAME field is recognised by its exact message text, with case and
                ' outer spaces ignored, and becomes a warning that HydroID is used instead.
                If Trim$(UCase(sMsg)) = "NAME DOES NOT EXIST FOR TSLAYER!" Then
                    message.AddWarning(sMsg & " Using HydroID field instead.")
                End If
            End If

            ' Empty counts as False, and only the text "true" sets the flag; any other text leaves
            ' it False.
            If ipValueGenerateGageFile.IsEmpty() Then
                bGagefile = False
            Else
                If ipValueGenerateGageFile.GetAsText = "true" Then
                    bGagefile = True
                Else
                    bGagefile = False
                End If
            End If

            'Variable hTable
            Dim VariableHashTableArc As New Hashtable
            Dim VariableHashTableDSS As New Hashtable
            Dim UnitHashTable As New Hashtable

            Dim configNodeParent As Xml.XmlNode
            Dim configNode As Xml.XmlNode
            Dim ival As Integer

            ' Each AHVariables child maps a variable key in its first attribute to names in its
            ' second and third attributes, all upper-cased; attributes are read by position, so
            ' their order in the XML matters.
            configNodeParent = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "DSSExportImport", "AHVariables", "", "")
            For ival = 0 To configNodeParent.ChildNodes.Count - 1
                configNode = configNodeParent.ChildNodes.Item(ival)
                ' Hashtable.Add throws on a repeated key, so two entries whose keys differ only in
                ' case stop the tool through the outer Catch.
                VariableHashTableArc.Add(configNode.Attributes(0).Value.ToUpper, configNode.Attributes(1).Value.ToUpper)
                VariableHashTableDSS.Add(configNode.Attributes(0).Value.ToUpper, configNode.Attributes(2).Value.ToUpper)
            Next

            ' Unit mappings come from AHUnits children: the first attribute is the key and the
            ' second the mapped unit, both upper-cased.
            configNodeParent = m_apProgMgr.GetFunctionParamNode(m_configNodeName, "DSSExportImport", "AHUnits", "", "")
            For ival = 0 To configNodeParent.ChildNodes.Count - 1
                configNode = configNodeParent.ChildNodes.Item(ival)
                UnitHashTable.Add(configNode.Attributes(0).Value.ToUpper, configNode.Attributes(1).Value.ToUpper)
            Next

            ' All inputs go over as text, the type id being the HYDROID code chosen from the list
            ' built in UpdateParameters; sErrorMsg is checked after the call for export failures.
            ArcHydroOp.ExportToDSS(pApLayersInput, ipValueDSSExportFile.GetAsText, ipValueStartTime.GetAsText, ipValueEndTime.GetAsText, ipValueTSTypesID.GetAsText, VariableHashTableArc, VariableHashTableDSS, UnitHashTable, iVerbose, trackcancel, message, sErrorMsg, bGagefile)

            Dim pOutComplete As IGPParameter
            pOutComplete = paramvalues.Element(m_outputCompleteIndex)
            ' A reported failure sets the derived output to False and adds an error; otherwise it
            ' is set to True.
            If sErrorMsg <> "" Then
                pOutComplete.Value.SetAsText("False")
                message.AddError(2, sErrorMsg)
                Exit Sub
            Else
                pOutComplete.Value.SetAsText("True")
            End If

        Catch ex As Exception
            ' Unexpected exceptions are logged and also shown to the user as an error carrying the
            ' full exception text.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        End Try
    End Sub
#End Region

#Region "IGPFunction Members"

    ''' <summary>
    ''' These private members mirror the IGPFunction2 members by forwarding to them.
    ''' </summary>
    Private Function IGPFunction_GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
        Return Nothing
    End Function

    Private ReadOnly Property IGPFunction_ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            ' Unlike the public property, this one also stores the fresh array in m_parameters,
            ' replacing any earlier cache.
            m_parameters = ParameterInfo
            Return m_parameters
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

    Private Sub IGPFunction_Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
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
    ''' Forwards to Validate, which fills m_parameters on first use.
    ''' </summary>
    Private Function IGPFunction_Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region

End Class
