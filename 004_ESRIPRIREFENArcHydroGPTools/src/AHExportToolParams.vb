' Implements a geoprocessing tool that takes another tool or model as input and writes one row per
' parameter of that tool into a ToolParams table. ParameterInfo builds the two parameters, an
' input tool and an output table, and records their positions in the index fields that
' UpdateParameters and Execute later read from the value array. ParameterInfo and Execute both
' look for a program manager in the current map first. If there is none, they load one from
' ArcHydroTools.xml in the application path, and that choice sets the config node and project name
' used to find the table. Validate fetches ParameterInfo on first use, lets UpdateParameters store
' the values and describe the output fields, then runs the utilities' internal validation, while
' Execute deletes earlier rows for the tool inside an edit session before storing new ones.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.PRIREFEN.GISXDE
Imports ESRI.PRIREFEN.ApFramework



''' <summary>
''' Registered under the name ExportToolParameters, which Name returns and FullName looks up through
''' the factory, so the three must stay in step.
''' </summary>
Public Class AHExportToolParams
    Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2

    'member variables
    Private m_geoProcessor As GeoProcessor = New GeoProcessor

    ''' <summary>
    ''' Created on the first ParameterInfo call; Validate, UpdateParameters and Execute use it
    ''' without creating it, so ParameterInfo must have run on this instance first.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo until UpdateParameters replaces them with
    ''' the current value array.
    ''' </summary>
    Private m_parameters As IArray
    ''' <summary>
    ''' Returned unchanged by MetadataFile.
    ''' </summary>
    Private m_metaDataFile As String = "ExportToolParameters_archydro.xml" 'name of the medata file
    Private m_helpContextID As Int64 = 60070005

    ''' <summary>
    ''' Full path of the fallback config file, set only when no program manager is found in the map.
    ''' </summary>
    Private m_ahdName As String
    ''' <summary>
    ''' Set only when the program manager comes from the map; otherwise it keeps whatever value it
    ''' had before.
    ''' </summary>
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed into GetProgMgrInMap and replaced by the node name LoadXml returns when the fallback
    ''' file is loaded.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of the two parameters in the value arrays; ParameterInfo sets them to 0 and 1, and
    ''' both read as 0 until it runs.
    ''' </summary>
    Private m_toolNameIndex As Integer
    Private m_toolParamsTableIndex As Integer

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Name
        Get
            Return "ExportToolParameters"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DisplayName
        Get
            Return "Export Tool Parameters"
        End Get
    End Property

    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.FullName
        Get
            ' The returned name is whatever the factory registers for ExportToolParameters.
            Dim pFunctionFactory As IGPFunctionFactory = New AHGPFunctionFactory
            Return CType(pFunctionFactory.GetFunctionName("ExportToolParameters"), IName)
        End Get

    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property


    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.ParameterInfo
        Get
            Try
                ' Lazy creation lets ParameterInfo be the first member called on a fresh instance.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                'get the program manager from the map, otherwise load it from default tool config template file
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                ' When the map holds no manager, a new one loads the config file from the
                ' application folder and the node name it returns replaces m_configNodeName.
                If (m_apProgMgr Is Nothing) Then
                    m_apProgMgr = New ApProgworkMgr

                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a manager from the map, the project name comes from the map element and
                    ' is passed to GetApLayer below.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If


                Dim pParameterArray As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim pInputParam As IGPParameterEdit3 = New GPParameter
                Dim pOutputParam As IGPParameterEdit3 = New GPParameter

                'First Parameter: Input Tool Name

                pInputParam.Name = "input_tool_name"
                pInputParam.DisplayName = "Input Tool or Model Name"
                ' This data type makes the first parameter accept a tool or model.
                pInputParam.DataType = New DEToolTypeClass
                pInputParam.Direction = esriGPParameterDirection.esriGPParameterDirectionInput
                pInputParam.ParameterType = esriGPParameterType.esriGPParameterTypeRequired
                pParameterArray.Add(pInputParam)

                m_toolNameIndex = 0

                'Second Parameter: Output TOOL Table

                Dim xName As String
                ' xName is declared empty and handed to GetApLayer together with the layer flags;
                ' GetGPParameterFromApLayer then builds the output parameter from the name and
                ' layer.
                Dim xLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "ToolParams", xName, True, ApLayer.ApLayerType.ApTableType, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare, Nothing)

                pOutputParam = ApConfigGP.GetGPParameterFromApLayer(xName, xLayer, "out_toolparams_table", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pParameterArray.Add(pOutputParam)

                m_toolParamsTableIndex = 1

                ' On an exception the error is logged and the getter ends without a Return, so the
                ' caller receives Nothing.
                Return pParameterArray

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Finally
                ' Runs on every exit path, success or failure, forcing a collection and waiting
                ' for finalizers.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try

        End Get
    End Property

    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Validate
        Try
            ' Filled once here; after UpdateParameters runs it holds the value array instead of
            ' the definitions.
            If (m_parameters Is Nothing) Then
                m_parameters = Me.ParameterInfo
            End If

            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If


            ' Runs after UpdateParameters so validation sees the output field description set
            ' there.
            Dim pValidateMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            ' UpdateMessages receives the same messages object that is returned to the caller.
            UpdateMessages(paramvalues, envMgr, pValidateMessages)

            Return pValidateMessages

        Catch ex As Exception
            ' On an exception, Validate returns a messages object holding the error.
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            Dim pErrorMessages As IGPMessages = New GPMessages
            ' Error code 2 is the same one Execute uses for its errors.
            pErrorMessages.AddError(2, ex.Message)
            Return pErrorMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

        Try
            'IN ADDITION to whatever steps are done with normal output, 
            'for Arc Hydro tools the parameter list also has to be kept on the object level
            'because other validate and execute functions can only accept the array of parameter.
            'this member variable will be used for all the parameter for other Validate, Execute functions.

            m_parameters = paramvalues

            Dim pToolParamsTable As ApLayer
            Dim pApLayers As New ApLayers
            ' Builds the same six-field ToolParams description that Execute builds, but without
            ' the geodatabase table type and create-if-missing options.
            pToolParamsTable = pApLayers.Create("ToolParams", False)
            Dim pApFields As ApFields = pToolParamsTable.Fields
            Dim pApField As ApField
            ' Each field is added under its tag name, which is how Execute later looks them up
            ' with GetApFieldByTagName.
            pApField = pApFields.Create("TOOLBOXNAME", ApField.ApFieldMustExist.ApTrue)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("TOOLNAME", ApField.ApFieldMustExist.ApTrue)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("PARAMNAME", ApField.ApFieldMustExist.ApTrue)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("PARAMDIRECTION", ApField.ApFieldMustExist.ApTrue)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("PARAMTYPE", ApField.ApFieldMustExist.ApTrue)
            pApFields.Add(pApField, pApField.TagName)
            pApField = pApFields.Create("PARAMVALUE", ApField.ApFieldMustExist.ApTrue)
            pApFields.Add(pApField, pApField.TagName)

            pApLayers.Add(pToolParamsTable, pToolParamsTable.TagName)

            Dim pOutputParam As IGPParameter = paramvalues.Element(m_toolParamsTableIndex)
            ' Field information is pushed onto the output parameter only once a table has been
            ' chosen; with an empty value the parameter is left as it is.
            If Not (m_gpUtilities.UnpackGPValue(pOutputParam).IsEmpty()) Then
                Dim pApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, pToolParamsTable.TagName, "", True, ApLayer.ApLayerType.ApTableType, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApNotCare, ApLayer.ApHas.ApNotCare, Nothing)

                ApConfigGP.UpdateGPParameterWithFields(pOutputParam, pToolParamsTable, pApLayer)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages

        Try
            ' Returns early when validation already holds an error; otherwise nothing is added
            ' either.
            If Messages.IsError Then
                Exit Sub
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
        End Try

    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction.Execute
        Dim editSessionOpen As Boolean = False
        Try
            ' Resolves the program manager again at run time, the same way as ParameterInfo, so
            ' the table lookup below uses the current map or the fallback file.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If (m_apProgMgr Is Nothing) Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim pToolParam As IGPParameter = paramvalues.Element(m_toolNameIndex)
            Dim pToolParamValue As IGPValue = m_gpUtilities.UnpackGPValue(pToolParam)
            Dim pOutputParam As IGPParameter = paramvalues.Element(m_toolParamsTableIndex)
            Dim pOutputValue As IGPValue = m_gpUtilities.UnpackGPValue(pOutputParam)

            Dim outputvalues As New Hashtable
            Dim pApLayer As ApLayer
            Dim pApLayers As New ApLayers

            ' This description asks for a geodatabase table that is created if it does not exist.
            pApLayer = pApLayers.Create("ToolParams", False, ApLayer.ApLayerType.ApGDBTableType, ApLayer.ApLayerCreation.ApCreateIfNotExist)

            Dim pApFields As ApFields = pApLayer.Fields
            Dim p_apField As ApField
            p_apField = pApFields.Create("TOOLBOXNAME", ApField.ApFieldMustExist.ApTrue)
            pApFields.Add(p_apField, p_apField.TagName)
            p_apField = pApFields.Create("TOOLNAME", ApField.ApFieldMustExist.ApTrue)
            pApFields.Add(p_apField, p_apField.TagName)
            p_apField = pApFields.Create("PARAMNAME", ApField.ApFieldMustExist.ApTrue)
            pApFields.Add(p_apField, p_apField.TagName)
            p_apField = pApFields.Create("PARAMDIRECTION", ApField.ApFieldMustExist.ApTrue)
            pApFields.Add(p_apField, p_apField.TagName)
            p_apField = pApFields.Create("PARAMTYPE", ApField.ApFieldMustExist.ApTrue)
            pApFields.Add(p_apField, p_apField.TagName)
            p_apField = pApFields.Create("PARAMVALUE", ApField.ApFieldMustExist.ApTrue)
            pApFields.Add(p_apField, p_apField.TagName)

            pApLayers.Add(pApLayer, pApLayer.TagName)
            ' Keyed by tag name so GetApLayersByGPValueCollection can match the chosen output
            ' value to the ToolParams description.
            outputvalues.Add(pApLayer.TagName, pOutputValue)

            Dim pResultMessage As String = ""
            Dim pApLayers2 As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, outputvalues, pResultMessage, Nothing, "", False)
            ' A non-empty result message means the table could not be resolved; it becomes the
            ' tool error and nothing is written.
            If pResultMessage <> "" Then
                message.AddError(2, pResultMessage)
                Exit Sub
            End If
            Dim pToolParamApLayer As ApLayer = pApLayers2.GetApLayerByTagName("ToolParams")
            Dim pTable As ITable = pToolParamApLayer.pTable
            ' Refreshes the field indexes against the actual table so the row writes below use the
            ' right column positions.
            pToolParamApLayer.Fields.UpdateFieldsIndex(pTable)

            Dim pToolBoxNameField As ApField = pToolParamApLayer.Fields.GetApFieldByTagName("TOOLBOXNAME")
            Dim pToolNameField As ApField = pToolParamApLayer.Fields.GetApFieldByTagName("TOOLNAME")
            Dim pParamNameField As ApField = pToolParamApLayer.Fields.GetApFieldByTagName("PARAMNAME")
            Dim pParamDirectionField As ApField = pToolParamApLayer.Fields.GetApFieldByTagName("PARAMDIRECTION")
            Dim pParamTypeField As ApField = pToolParamApLayer.Fields.GetApFieldByTagName("PARAMTYPE")
            Dim pParamValueField As ApField = pToolParamApLayer.Fields.GetApFieldByTagName("PARAMVALUE")

            ' Opens the tool chosen in the first parameter; its ParameterInfo supplies the
            ' parameters written out below.
            Dim pTool As IGPTool = m_geoProcessor.Open(CObj(pToolParamValue))
            Dim pToolParameters As IArray = pTool.ParameterInfo

            ' Rows are created inside this edit session; CleanupEditSession runs after every
            ' parameter row has been stored, or in the error handler, which aborts the edits.
            m_gpUtilities.SetupEditSession(pTable)
            editSessionOpen = True

            Dim pFilter As IQueryFilter = New QueryFilter
            ' The key is tool name, underscore, toolbox alias, with single quotes doubled. For
            ' tool Flow in a toolbox aliased ah, the filter is TOOLNAME = 'Flow_ah' on the field
            ' resolved for that tag. A name such as O'Neil becomes O''Neil inside the literal.
            pFilter.WhereClause = pToolNameField.Name & " = '" & Replace(pTool.Name & "_" & pTool.Toolbox.Alias, "'", "''") & "'"

            ' A failed delete stops the export, so no new rows are added next to earlier
            ' rows for this tool.
            Try
                pTable.DeleteSearchedRows(pFilter)
            Catch
                Throw
            End Try

            ' One row per parameter: a tool with three parameters yields three rows that share the
            ' same toolbox path and TOOLNAME value.
            For i = 0 To pToolParameters.Count - 1 Step 1

                Dim pToolParameter As IGPParameter = pToolParameters.Element(i)


                Dim pRow As IRow = pTable.CreateRow
                pRow.Value(pToolBoxNameField.index) = pTool.Toolbox.PathName
                ' Must match the value built for the filter above, so the next export of this tool
                ' deletes these rows.
                pRow.Value(pToolNameField.index) = pTool.Name & "_" & pTool.Toolbox.Alias
                pRow.Value(pParamNameField.index) = pToolParameter.Name
                ' Direction and ParameterType are written as their enum values, and the parameter
                ' value as its text form.
                pRow.Value(pParamDirectionField.index) = pToolParameter.Direction
                pRow.Value(pParamTypeField.index) = pToolParameter.ParameterType
                pRow.Value(pParamValueField.index) = pToolParameter.Value.GetAsText

                pRow.Store()
            Next
            ' Cleared before cleanup so a failure inside CleanupEditSession is not followed by a
            ' second, aborting cleanup in the handler.
            editSessionOpen = False
            ' Passing False ends the session and keeps the stored rows.
            m_gpUtilities.CleanupEditSession(False)
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString(), False, -1, True, "", Nothing)
            If editSessionOpen Then
                m_gpUtilities.CleanupEditSession(True)
            End If
            ' The full exception text, not just the message as in Validate, goes to the tool
            ' messages.
            message.AddError(2, ex.ToString)
        End Try
    End Sub
End Class
