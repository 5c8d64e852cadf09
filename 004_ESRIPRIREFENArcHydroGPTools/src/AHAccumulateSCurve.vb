' Implements one geoprocessing tool that accumulates incremental time series for subwatersheds
' between a start and end time, writing the result to an output time-series table. ParameterInfo
' builds eight parameters in a fixed order and records their positions in the index fields.
' Validate stores that parameter template, calls UpdateParameters to fill the source and target
' variable ID choices from the variable-definition table, then runs framework validation. Execute
' validates again and swaps failing inputs for configured layers. It then pairs each parameter
' with an ApLayer field definition, resolves them, calls ArcHydroOp.AccumulateSCurve and may add
' the output table to the map. Validate and Execute depend on pGPutils2, which only ParameterInfo
' creates, so ParameterInfo must run first.
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.WshpTools
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.IO
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ADF
Imports System.Runtime.InteropServices

''' <summary>
''' The geoprocessing framework drives this class through the IGPFunction2 members. The private
''' members whose names end in 1 are not bound to the interface.
''' </summary>
Public Class AHAccumulateSCurve
    Implements IGPFunction2

#Region "class members"

    ''' <summary>
    ''' Created lazily in ParameterInfo; Execute, Validate and UpdateParameters dereference it
    ''' without creating it.
    ''' </summary>
    Private pGPutils2 As IGPUtilities2 = Nothing 'geoprocessing utilities to help deal with values and parameters
    ''' <summary>
    ''' Validate fills this from ParameterInfo when it is empty, and UpdateParameters replaces it
    ''' with the current values. Execute passes it to InternalValidate as the parameter template.
    ''' </summary>
    Private pParameters As IArray 'calling parameters (will be) stored here when validate is called
    ''' <summary>
    ''' Read only for its AddOutputsToMap setting at the end of Execute.
    ''' </summary>
    Private pGPProcessor As GeoProcessor = New GeoProcessor

    ''' <summary>
    ''' Full path of ArcHydroTools.xml under the application path; set only when no program manager
    ''' is found in the map.
    ''' </summary>
    Private g_ahdName As String
    ''' <summary>
    ''' Set only when a program manager is found in the map; otherwise it keeps its earlier value
    ''' and is passed on as is.
    ''' </summary>
    Private m_aHProjName As String
    Private g_metaDataFile As String = "AccumulateIncrementalTimeSeries_archydro.xml"
    ''' <summary>
    ''' Re-resolved on every ParameterInfo and Execute call, either taken from the map or newly
    ''' loaded from the XML file.
    ''' </summary>
    Private m_pApProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed into GetProgMgrInMap and replaced by LoadXml's result when the configuration is
    ''' loaded fresh.
    ''' </summary>
    Private m_ConfigNodeName As String

    'parameters index
    Private m_subwatershedIndex As Integer
    ''' <summary>
    ''' ParameterInfo assigns these positions 0 through 7 in the order it adds parameters.
    ''' m_TSTypeTableIndex holds the variable-definition table's position, which is 2.
    ''' UpdateParameters uses these fields, while Execute uses literal positions, so both must
    ''' follow the same order.
    ''' </summary>
    Private m_outTimeSeriesTableIndex As Integer
    Private m_TimeSeriesTableIndex As Integer
    Private m_TSTypeSourceIndex As Integer
    Private m_StartTimeIndex As Integer
    Private m_EndTimeIndex As Integer
    Private m_TSTypeTableIndex As Integer
    Private m_tsTypeIDTargetIndex As Integer

#End Region


#Region "IGPFunction2 Members"

    ''' <summary>
    ''' Fixed COM identifiers for this class; changing them changes its COM identity.
    ''' </summary>
    Public Const ClassId As String = "5bc52f57-30ea-4847-b6cf-975a3ac4bc40"
    Public Const InterfaceId As String = "1707fc11-de24-41c5-bf5c-01981d3e58d1"
    Public Const EventsId As String = "3dd997cf-c6df-4d55-980c-652553486fab"
    ''' <summary>
    ''' Returned by HelpContext, which narrows it to Integer; the value fits in 32 bits.
    ''' </summary>
    Private pHelpContextID As Long = 60060201

    ''' <summary>
    ''' Returning Nothing supplies no custom dialog class for the tool.
    ''' </summary>
    ReadOnly Property DialogCLSID() As UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property DialogCLSID1() As UID
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return "Accumulate Incremental TimeSeries"
        End Get
    End Property

    Private ReadOnly Property DisplayName1() As String
        Get
            Return Nothing
        End Get
    End Property

    Sub Execute1(ByVal paramvalues As IArray, ByVal TrackCancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)

    End Sub

    ''' <summary>
    ''' Execute runs in stages: validate, substitute configured defaults for failing inputs, and
    ''' validate again. It then defines the expected schema of each dataset, resolves the datasets,
    ''' runs the accumulation, and finally adds the output to the map. Errors are reported through
    ''' message rather than thrown.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Try
            Dim mvResult As IGPMessages
            ' This first pass uses updateValues False, so parameters are not changed; its
            ' per-parameter messages decide which inputs get defaults below.
            mvResult = pGPutils2.InternalValidate(pParameters, paramvalues, False, False, envMgr)
            Dim isError As Boolean = False
            If mvResult.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                isError = True
            End If
            '21092: set value from config.xml
            m_pApProgMgr = ApConfigGP.GetProgMgrInMap(m_ConfigNodeName, "ArcHydroTools.xml")
            If m_pApProgMgr Is Nothing Then
                m_pApProgMgr = New ApProgworkMgr
                g_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_ConfigNodeName = m_pApProgMgr.LoadXml(g_ahdName)
            Else
                m_aHProjName = m_pApProgMgr.pUtils.GetMapElementName(m_pApProgMgr.pMxDoc, m_pApProgMgr.pMap.Name, m_pApProgMgr.pMap)
            End If

            Dim paramName As String
            Dim pApLayer As ApLayer
            ' The message at position 0 belongs to the subwatershed parameter. When it fails, that
            ' parameter is overwritten with the layer configured under the tag Subwatershed, and a
            ' second validation is forced.
            If mvResult.GetMessage(0).IsError Then ' check input_features
                Dim gpParamitem As IGPParameter = paramvalues.Element(0)
                Dim arparameter As IGPParameter = paramvalues.Element(0)
                Dim pGpValue As IGPValue
                pGpValue = pGPutils2.UnpackGPValue(gpParamitem)
                pApLayer = ApConfigGP.GetApLayer(m_pApProgMgr, m_ConfigNodeName, m_aHProjName, "Subwatershed", paramName)
                pGpValue = ApConfigGP.GPValueFromApLayer(paramName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                pGPutils2.PackGPValue(pGpValue, arparameter)
                isError = True
            End If

            ' Same substitution for the input time-series table, using the layer configured under
            ' TSTABLE.
            If mvResult.GetMessage(1).IsError Then ' check input_features
                Dim gpParamitem As IGPParameter = paramvalues.Element(1)
                Dim arparameter As IGPParameter = paramvalues.Element(1)
                Dim pGpValue As IGPValue
                pGpValue = pGPutils2.UnpackGPValue(gpParamitem)
                pApLayer = ApConfigGP.GetApLayer(m_pApProgMgr, m_ConfigNodeName, m_aHProjName, "TSTABLE", paramName)
                pGpValue = ApConfigGP.GPValueFromApLayer(paramName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                pGPutils2.PackGPValue(pGpValue, arparameter)
                isError = True
            End If

            ' Same substitution for the variable-definition table, using the layer configured
            ' under VariableDefinition.
            If mvResult.GetMessage(2).IsError Then ' check input_features
                Dim gpParamitem As IGPParameter = paramvalues.Element(2)
                Dim arparameter As IGPParameter = paramvalues.Element(2)
                Dim pGpValue As IGPValue
                pGpValue = pGPutils2.UnpackGPValue(gpParamitem)
                pApLayer = ApConfigGP.GetApLayer(m_pApProgMgr, m_ConfigNodeName, m_aHProjName, "VariableDefinition", paramName)
                pGpValue = ApConfigGP.GPValueFromApLayer(paramName, pApLayer, esriGPParameterDirection.esriGPParameterDirectionInput)
                pGPutils2.PackGPValue(pGpValue, arparameter)
                isError = True
            End If


            ' Validation runs again only after a substitution, so the replaced values are checked;
            ' otherwise the first result stands.
            If (isError) Then
                mvResult = pGPutils2.InternalValidate(pParameters, paramvalues, False, False, envMgr)
            End If

            ' Any remaining error stops the run before any data is read; the framework shows the
            ' validation messages.
            If mvResult.MaxSeverity = esriGPMessageSeverity.esriGPMessageSeverityError Then
                ''send back validate error to the toolbox
                Exit Sub
            End If

            ' decode parameters
            Dim gpValue_subwatershed As IGPValue = pGPutils2.UnpackGPValue(paramvalues.Element(0))
            ' Positions 0 through 7 here must match the order in ParameterInfo: subwatershed,
            ' input table, variable definitions, source ID, target ID, start, end, output.
            Dim gpValue_in_timeseries_table As IGPValue = pGPutils2.UnpackGPValue(paramvalues.Element(1))
            Dim gpValue_variableDefinition As IGPValue = pGPutils2.UnpackGPValue(paramvalues.Element(2))
            Dim gpValue_tstypeSource As IGPValue = pGPutils2.UnpackGPValue(paramvalues.Element(3))
            Dim gpValue_tstypeIDTarget As IGPValue = pGPutils2.UnpackGPValue(paramvalues.Element(4))
            Dim gpValue_startTime As IGPValue = pGPutils2.UnpackGPValue(paramvalues.Element(5))
            Dim gpValue_endTime As IGPValue = pGPutils2.UnpackGPValue(paramvalues.Element(6))
            Dim gpValue_out_timeSeries_table As IGPValue = pGPutils2.UnpackGPValue(paramvalues.Element(7))

            ' The program's debug level is passed unchanged to the accumulation.
            Dim debugLevel As Integer = ApConfigBasic.ProgDebugLevel

            ' Maps each ApLayer tag to the user's GP value, so GetApLayersByGPValueCollection can
            ' pair each schema definition with a dataset.
            Dim ahHashtable As Hashtable = New Hashtable

            '' pack 
            Dim arHydroLayers As ApLayers = New ApLayers
            Dim pApField As ApField

            'define subwatershed layer
            pApLayer = arHydroLayers.Create("Subwatershed", True)
            ' The subwatershed features must carry HYDROID.
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Required)
                .Add(pApField, pApField.TagName)
            End With
            arHydroLayers.Add(pApLayer, pApLayer.TagName)
            ahHashtable.Add(pApLayer.TagName, gpValue_subwatershed)


            'define istic layer
            pApLayer = arHydroLayers.Create("TSTABLE", True)
            ' The input table must carry FEATUREID, VARID, TSTIME and TSVALUE. TSTIME_DBL is only
            ' marked Returned, so it need not exist beforehand.
            With pApLayer.Fields
                pApField = .Create("FEATUREID", ApField.ApFieldMustExist.Required)
                .Add(pApField, pApField.TagName)
                pApField = .Create("VARID", ApField.ApFieldMustExist.Required)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TSTIME", ApField.ApFieldMustExist.Required)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TSVALUE", ApField.ApFieldMustExist.Required)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TSTIME_DBL", ApField.ApFieldMustExist.Returned)
                .Add(pApField, pApField.TagName)
            End With
            arHydroLayers.Add(pApLayer, pApLayer.TagName)
            ahHashtable.Add(pApLayer.TagName, gpValue_in_timeseries_table)

            'now define the vardef layer
            pApLayer = arHydroLayers.Create("VariableDefinition", True)
            ' The variable-definition table must carry HYDROID, TIMESTEP, TIMEUNITS and DATATYPE.
            With pApLayer.Fields
                pApField = .Create("HYDROID", ApField.ApFieldMustExist.Required)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TIMESTEP", ApField.ApFieldMustExist.Required)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TIMEUNITS", ApField.ApFieldMustExist.Required)
                .Add(pApField, pApField.TagName)
                pApField = .Create("DATATYPE", ApField.ApFieldMustExist.Required)
                .Add(pApField, pApField.TagName)
            End With
            arHydroLayers.Add(pApLayer, pApLayer.TagName)
            ahHashtable.Add(pApLayer.TagName, gpValue_variableDefinition)

            'define incremental hydro
            pApLayer = arHydroLayers.Create("TSTARGET", False, ApLayer.ApLayerType.defINCREMENTAL, ApLayer.ApLayerCreation.canCreateLayer)
            With pApLayer.Fields
                pApField = .Create("FEATUREID", ApField.ApFieldMustExist.Returned)
                .Add(pApField, pApField.TagName)
                pApField = .Create("VARID", ApField.ApFieldMustExist.Returned)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TSTIME", ApField.ApFieldMustExist.Returned)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TSVALUE", ApField.ApFieldMustExist.Returned)
                .Add(pApField, pApField.TagName)

            End With
            arHydroLayers.Add(pApLayer, pApLayer.TagName)
            ahHashtable.Add(pApLayer.TagName, gpValue_out_timeSeries_table)

            Dim resultApLayers As ApLayers
            Dim strMsg As String
            ' A non-empty strMsg means resolution failed. strMsg starts as Nothing, and Visual
            ' Basic treats a Nothing string as equal to "", so a strMsg left untouched counts as
            ' success.
            resultApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_pApProgMgr, m_ConfigNodeName, m_aHProjName, arHydroLayers, ahHashtable, strMsg)
            If strMsg <> "" Then
                message.AddError(2, strMsg)
                Exit Sub
            End If

            ' do accumulate
            Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar = Nothing
            ' A status bar is passed only when a program manager is registered in the map;
            ' otherwise the operation receives Nothing.
            If Not ApConfigGP.ApProgMgrInMap Is Nothing Then
                pStatusBar = ApConfigGP.ApProgMgrInMap.pUtils.pStatusBar
            End If
            Dim strErrMsg As String = ""
            ' Times are passed as text. The source and target IDs are converted from their text
            ' with CType, so "12" becomes 12. Text that is not a number throws an
            ' InvalidCastException, which the Catch below reports as an error.
            ArcHydroOp.AccumulateSCurve(resultApLayers, gpValue_startTime.GetAsText(), gpValue_endTime.GetAsText(),
                                   CType(gpValue_tstypeSource.GetAsText(), Integer),
                                   CType(gpValue_tstypeIDTarget.GetAsText(), Integer), debugLevel,
                                   trackcancel, message, strErrMsg, pStatusBar)
            ' strErrMsg starts as "", so only a message set by the operation stops the tool here.
            If strErrMsg <> "" Then
                message.AddError(2, strErrMsg)
                Exit Sub
            End If

            ' When the framework cannot add to the map, the run ends here and the output parameter
            ' keeps the user's text.
            If (Not pGPutils2.CanAddToMap()) Then Return 'GP background processing doesn't support add to map
            If pGPProcessor.AddOutputsToMap AndAlso (Not gpValue_out_timeSeries_table.IsEmpty()) Then
                Dim oParam As IGPParameter = CType(paramvalues.Element(7), IGPParameter)
                ' The output is looked up by its tag in the resolved set, not taken from the
                ' user's text.
                pApLayer = resultApLayers.GetApLayerByTagName("TSTARGET")

                ' add to map
                Dim strLayerPath As String = ""
                Dim strDomainVaule As String = ApConfigGP.GetApLayerFullPath(pApLayer, strLayerPath)
                ' Rebuilds the output value as a table that points at the resolved full path, so
                ' the output parameter and the added map layer name the table that was actually
                ' written.
                gpValue_out_timeSeries_table = pGPutils2.CreateParameterValue(strDomainVaule, New DETableType, esriGPParameterDirection.esriGPParameterDirectionOutput)
                pGPutils2.PackGPValue(gpValue_out_timeSeries_table, oParam)
                pGPutils2.AddToMap(gpValue_out_timeSeries_table, pApLayer.Name, False, Nothing)
                oParam.Value.SetAsText(strDomainVaule)
            End If

        Catch ex As Exception
            ' ex.ToString includes the stack trace, so the whole trace becomes the tool's error
            ' message.
            message.AddError(2, ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Any exception here is only logged; it never adds a message to the validation result.
    ''' </summary>
    Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            'This method is where you can detect some potential problems beyond the basic dataType,
            'value type, value range cases handled by the framework
            Dim paramError As Boolean = CType(Messages, IGPMessage).IsError()

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' UpdateParameters is called from Validate when updateValues is True. It rebuilds the source
    ''' and target ID choice lists from the variable-definition table, then refreshes the output
    ''' parameter's field schema. It reads the index fields, so ParameterInfo must already have run.
    ''' </summary>
    Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        Dim pApField As ApField
        Dim pApLayer As ApLayer
        Dim pApGPLayer As ApLayer
        Dim pRows As ICursor = Nothing
        Try

            'This method will be called more than once.  You need to make sure that all of your updates work
            'multiple times in a row without changing the domain values too much.  In particular, you should
            'make sure that you test for existing values in domains before changing them and only change them 
            'if there is a good reason
            pParameters = paramvalues
            'set the selection parameter's domain to provide a set of choices 
            '******************************************** Populdate Choice List
            ' values for TS_TStype
            Dim gpParameter_TStype As IGPParameter = paramvalues.Element(m_TSTypeTableIndex)
            Dim gpValue_TStype_in As IGPValue = pGPutils2.UnpackGPValue(gpParameter_TStype)
            ' The choices are rebuilt only while the variable-definition parameter is unvalidated,
            ' that is, after it changed. Repeated calls therefore leave the user's selections
            ' alone.
            If Not gpParameter_TStype.HasBeenValidated Then
                Dim pgpParam2 As IGPParameterEdit3 = paramvalues.Element(m_TSTypeSourceIndex)
                Dim gpValue_TS_typeSource As IGPValue = pGPutils2.UnpackGPValue(pgpParam2)
                Dim pgpParam3 As IGPParameterEdit3 = paramvalues.Element(m_tsTypeIDTargetIndex)
                Dim gpValue_TS_typeTarget As IGPValue = pGPutils2.UnpackGPValue(pgpParam3)

                Dim pTSTable As ITable
                Dim qFilter As IQueryFilter
                ' check to see if the passed table from the toolbox could be vaild
                Dim pCodedValueDomain As IGPCodedValueDomain = New GPCodedValueDomain
                Dim pRow As IRow
                ' Any failure while reading the table ends up in the empty Catch. It keeps
                ' whatever codes were already added and is not logged.
                Try '21032: improve code
                    ' The decoded query filter is not applied; Search(Nothing) below reads every
                    ' row.
                    pGPutils2.DecodeTableView(gpValue_TStype_in, pTSTable, qFilter)
                    If Not pTSTable Is Nothing Then
                        Dim pFieldIndexVariableName As Integer = pTSTable.FindField("VARNAME")
                        Dim pFieldIndexHydroID As Integer = pTSTable.FindField("HYDROID")

                        'only populate domain on valid fields
                        If pFieldIndexHydroID > 0 And pFieldIndexVariableName > 0 Then
                            pRows = pTSTable.Search(Nothing, False)
                            pRow = pRows.NextRow()
                            ' loop through each record and add to domain
                            Do While (Not pRow Is Nothing)
                                Dim strName As Object = pRow.Value(pFieldIndexVariableName)
                                Dim strID As Object = pRow.Value(pFieldIndexHydroID)
                                ' Rows with a null name or ID are skipped. Each code is the
                                ' HYDROID with the label "HYDROID-VARNAME", so HYDROID 5 with
                                ' VARNAME Flow appears as 5-Flow and passes 5 on to Execute.
                                If Not IsDBNull(strName) And Not IsDBNull(strID) Then pCodedValueDomain.AddStringCode(strID, strID & "-" & strName)
                                pRow = pRows.NextRow()
                            Loop
                        End If
                    End If
                    'Release ComObjects 
                    If Not pRows Is Nothing Then
                        Marshal.ReleaseComObject(pRows)
                        pRows = Nothing
                    End If
                Catch ex As Exception
                End Try
                ' With no codes, both parameters keep their earlier domain and value. Otherwise
                ' both get the same domain and are reset to its first code, which discards the
                ' user's earlier choice.
                If pCodedValueDomain.CodeCount > 0 Then
                    'add this to the new domain
                    pgpParam2.Domain = pCodedValueDomain
                    gpValue_TS_typeSource.SetAsText(pCodedValueDomain.Value(0).GetAsText())
                    pGPutils2.PackGPValue(gpValue_TS_typeSource, pgpParam2)
                    pgpParam3.Domain = pCodedValueDomain
                    gpValue_TS_typeTarget.SetAsText(pCodedValueDomain.Value(0).GetAsText())
                    pGPutils2.PackGPValue(gpValue_TS_typeTarget, pgpParam3)
                End If

            End If
            '****************************************** end of Populate Choice List

            'define the flow ts_out table with field.alisa names
            Dim pApLayers As ApLayers = New ApLayers
            ' Defines the same four Returned output fields as Execute, so the output parameter
            ' shows the schema the operation will produce.
            pApLayer = pApLayers.Create("TSTARGET", True)
            With pApLayer.Fields
                pApField = .Create("FEATUREID", ApField.ApFieldMustExist.Returned)
                .Add(pApField, pApField.TagName)
                pApField = .Create("VARID", ApField.ApFieldMustExist.Returned)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TSTIME", ApField.ApFieldMustExist.Returned)
                .Add(pApField, pApField.TagName)
                pApField = .Create("TSVALUE", ApField.ApFieldMustExist.Returned)
                .Add(pApField, pApField.TagName)
            End With
            pApLayers.Add(pApLayer, pApLayer.TagName)
            Dim gpParameter As IGPParameter = paramvalues.Element(m_outTimeSeriesTableIndex)
            pApGPLayer = pApLayers.GetApLayerByTagName("TSTARGET")
            ' The configured TSTARGET layer is looked up by tag with an empty name.
            ' UpdateGPParameterWithFields then combines it with the field definition above into
            ' the output parameter.
            pApLayer = ApConfigGP.GetApLayer(m_pApProgMgr, m_ConfigNodeName, m_aHProjName, pApGPLayer.TagName, "", True)
            ApConfigGP.UpdateGPParameterWithFields(gpParameter, pApGPLayer, pApLayer)

            ' Return leaves the Try block, and the Finally block still runs.
            Return

        Catch ex As Exception
            ' Errors are only logged, so validation goes on with whatever updates were made before
            ' the failure.
            ApConfig.Write2Log(ex.ToString())
        Finally
            If Not pRows Is Nothing Then
                Marshal.ReleaseComObject(pRows)
                pRows = Nothing
            End If
        End Try
    End Sub

    Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        'If you overloaded this you need to handle everything inside of your method or call the framework method
        Return Nothing
    End Function

    ''' <summary>
    ''' Reading ParameterInfo when pParameters is empty also creates pGPutils2 and sets the index
    ''' fields. After UpdateParameters has run, pParameters holds the current values, and those
    ''' serve as the template for InternalValidate.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        'If you overloaded this you need to handle everything inside of your method or call the framework method
        Try
            'store the parameters
            If pParameters Is Nothing Then pParameters = ParameterInfo
            If (updateValues) Then
                UpdateParameters(paramvalues, envMgr)
            End If
            Dim mvResult As IGPMessages = pGPutils2.InternalValidate(pParameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, mvResult)

            Return mvResult
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString())
            ' Exceptions are turned into a new message set with one error instead of being passed
            ' back to the framework.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' A new factory is created on each read, and the name is looked up with the same string that
    ''' Name returns.
    ''' </summary>
    ReadOnly Property FullName() As IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Dim pGPFunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return (pGPFunctionFactory.GetFunctionName("AccumulateIncrementalTimeSeries"))
        End Get
    End Property

    Private ReadOnly Property FullName1() As IName
        Get
            Return Nothing
        End Get
    End Property

    Function GetRenderer1(ByVal pParam As IGPParameter) As Object
        'Explicitly return Nothing for all other cases 
        Return Nothing
    End Function

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

    ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return pHelpContextID
        End Get
    End Property

    Private ReadOnly Property HelpContext1() As Integer
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            ' Help file paired with the context ID in HelpContext.
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Private ReadOnly Property HelpFile1() As String
        Get
            Return Nothing
        End Get
    End Property

    Function IsLicensed1() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' No license check is made; the tool always reports itself as licensed.
    ''' </summary>
    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return True
    End Function

    ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            ' Returns the metadata file name set in the field declaration.
            Return g_metaDataFile
        End Get
    End Property

    Private ReadOnly Property MetadataFile1() As String
        Get
            Return Nothing
        End Get
    End Property

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return "AccumulateIncrementalTimeSeries"
        End Get
    End Property

    Private ReadOnly Property Name1() As String
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' ParameterInfo creates the utilities, resolves the program manager and builds the eight
    ''' parameters in the fixed order the index fields record. The three inputs and the output are
    ''' shaped from configured layers. On an exception it logs, and the getter ends without a value,
    ''' so it returns Nothing.
    ''' </summary>
    ReadOnly Property ParameterInfo() As IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Try

                If pGPutils2 Is Nothing Then pGPutils2 = New GPUtilities

                ' get m_pApProgMgr from mxd; load ap_xmlConfig
                m_pApProgMgr = ApConfigGP.GetProgMgrInMap(m_ConfigNodeName, "ArcHydroTools.xml")
                If m_pApProgMgr Is Nothing Then
                    m_pApProgMgr = New ApProgworkMgr
                    g_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_ConfigNodeName = m_pApProgMgr.LoadXml(g_ahdName)
                Else
                    m_aHProjName = m_pApProgMgr.pUtils.GetMapElementName(m_pApProgMgr.pMxDoc, m_pApProgMgr.pMap.Name, m_pApProgMgr.pMap)
                End If

                ' The new GPParameter objects are placeholders; each is replaced by a configured
                ' parameter before being added.
                Dim APParameters As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim APParam As IGPParameterEdit3 = New GPParameter
                Dim AParam As IGPParameterEdit3 = New GPParameter

                'input subwatershed
                Dim paramName As String
                Dim pApLayer As ApLayer

                pApLayer = ApConfigGP.GetApLayer(m_pApProgMgr, m_ConfigNodeName, m_aHProjName, "Subwatershed", paramName)
                APParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_subwatershed_features", esriGPParameterDirection.esriGPParameterDirectionInput)
                APParameters.Add(APParam)
                m_subwatershedIndex = 0

                'input streamflows
                pApLayer = ApConfigGP.GetApLayer(m_pApProgMgr, m_ConfigNodeName, m_aHProjName, "TSTABLE", paramName)
                APParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_timeseries_table", esriGPParameterDirection.esriGPParameterDirectionInput)
                APParameters.Add(APParam)
                m_TimeSeriesTableIndex = 1

                ' input variable definitions
                pApLayer = ApConfigGP.GetApLayer(m_pApProgMgr, m_ConfigNodeName, m_aHProjName, "VariableDefinition", paramName)
                APParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_variabledefinition_table", esriGPParameterDirection.esriGPParameterDirectionInput)
                APParameters.Add(APParam)
                m_TSTypeTableIndex = 2

                '(ts_type + variable_source + time_step)
                Dim gpDomain As IGPDomain = ApConfigGP.ReturnStringDomain(New String() {""})
                APParam = ApConfigGP.GetGPParameterStringDomain(gpDomain, "", "tsvarid_source", "Source Time Series Variable ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                APParameters.Add(APParam)
                m_TSTypeSourceIndex = 3

                '(ts_type + variable_target + time_step + string domain..)
                APParam = ApConfigGP.GetGPParameterStringDomain(gpDomain, "", "tsvarid_target", "Target Time Series Variable ID", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                APParameters.Add(APParam)
                m_tsTypeIDTargetIndex = 4


                'start_time
                APParam = ApConfigGP.GetGPParameterDate("start_time", "Starting Time [mm/dd/yyyy]")
                APParameters.Add(APParam)
                m_StartTimeIndex = 5

                'end_time
                APParam = ApConfigGP.GetGPParameterDate("end_time", "Ending Time [mm/dd/yyyy]")
                APParameters.Add(APParam)
                m_EndTimeIndex = 6

                ' output TSTARGET
                pApLayer = ApConfigGP.GetApLayer(m_pApProgMgr, m_ConfigNodeName, m_aHProjName, "TSTARGET", paramName)
                ' Unlike the inputs, which pass an empty name, the output passes paramName as its
                ' first argument.
                AParam = ApConfigGP.GetGPParameterFromApLayer(paramName, pApLayer, "out_timeseries_table", esriGPParameterDirection.esriGPParameterDirectionOutput)
                APParameters.Add(AParam)
                m_outTimeSeriesTableIndex = 7

                Return APParameters

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString)
            Finally
                ' Runs every time the property is read, including successful reads, and forces a
                ' collection and then waits for finalizers.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Private ReadOnly Property ParameterInfo1() As IArray
        Get
            Return Nothing
        End Get
    End Property
#End Region

End Class
