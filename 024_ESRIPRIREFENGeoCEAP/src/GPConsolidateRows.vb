' Copies an input table to an output table, then merges every group of rows that share the same
' values in a chosen set of fields into one row whose percent field holds the group's total.
' ParameterInfo builds four parameters and records their positions in the index fields.
' UpdateParameters fills the reduction-field choices from the input table, and Validate runs these
' before InternalValidate. Execute resolves the configuration manager, pairs the input and output
' values with layer tags and hands them to ConsolidateRowsWk, which does the copying and merging.
' m_gpUtilities is created only in ParameterInfo, so that property must run before
' UpdateParameters or Execute.
Imports System.Runtime.InteropServices
Imports System.IO

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueID
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor

''' <summary>
''' Each member whose name ends in 1 implements IGPFunction2 by forwarding to the IGPFunction member
''' of the same name, so both interfaces behave alike.
''' </summary>
Public Class GPConsolidateRows
    Implements IGPFunction
    Implements IGPFunction2
    ''' <summary>
    ''' Created lazily in ParameterInfo; Validate, UpdateParameters and Execute read it without
    ''' creating it.
    ''' </summary>
    Dim m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Set by Validate from ParameterInfo on first use, then replaced by UpdateParameters with the
    ''' array of values it is given.
    ''' </summary>
    Dim m_parameters As IArray
    Dim m_metaDataFile As String = "ConsolidateRows_archydro.xml"
    ''' <summary>
    ''' Returned by HelpContext as an Integer.
    ''' </summary>
    Dim m_helpContextID As Long = 60090003

    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Found in the current map by configuration node name, or else newly created and loaded from
    ''' the configuration XML in the application path.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String
    ''' <summary>
    ''' Positions in the array built by ParameterInfo: 0 input table, 1 percent field, 2 reduction
    ''' fields, 3 output table. They are set as each parameter is added, so any reordering there
    ''' must update them.
    ''' </summary>
    Private m_hruIndex, m_hruModIndex, m_pctSubFieldIndex, m_hruReduFieldIndex As Integer
    '
    ' Name of the function
    Public ReadOnly Property Name() As String
        Get
            ' Must match the string FullName passes to the factory, or the tool's name lookup
            ' fails.
            Return "ConsolidateRows"
        End Get
    End Property
    '
    ' Display name of the function
    Public ReadOnly Property DisplayName() As String
        Get
            Return "Consolidate Rows"
        End Get
    End Property
    '
    ' Full name of this function
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            ' Asks the tool's function factory for the name registered under the same string that
            ' Name returns.
            Dim gpFact As IGPFunctionFactory = New GPFunctionFactoryGeoCEAP
            Return gpFact.GetFunctionName("ConsolidateRows")
        End Get
    End Property
    '
    ' Renderer object
    Public Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object

    End Function
    '
    ' Help context ID
    Public ReadOnly Property HelpContext() As Integer
        Get
            Return m_helpContextID
        End Get
    End Property
    '
    ' Help file
    Public ReadOnly Property HelpFile() As String
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property
    '
    ' Licence information
    Public Function IsLicensed() As Boolean

        ' Returns True unconditionally, so the tool never reports a licence restriction.
        Return True


    End Function
    '
    ' The relative path and filename for the tool metadata file.
    Public ReadOnly Property MetadataFile() As String
        Get
            Return m_metaDataFile
        End Get
    End Property
    '
    ' Dialogue object
    Public ReadOnly Property DialogCLSID As ESRI.ArcGIS.esriSystem.UID
        Get
            ' Return Nothing for default tool dialogue
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Builds a new parameter array on every call. It resolves the configuration first because the
    ''' input and output parameters are defined from configured layers.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            Try

                If (m_gpUtilities Is Nothing) Then
                    m_gpUtilities = New GPUtilities
                End If
                ' On the first call m_configNodeName has not been set yet; LoadXml in the fallback
                ' branch supplies it.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                If m_apProgMgr Is Nothing Then

                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' The project name is read only when the manager comes from the map; in the
                    ' other branch m_ahProjName keeps whatever it held before.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

                End If

                Dim Parameters As IArray = New ArrayClass
                Dim inputDETable As IGPParameterEdit3 = New GPParameterClass
                Dim RunParams As IGPParameterEdit3 = New GPParameterClass
                Dim outputDETable As IGPParameterEdit3 = New GPParameterClass
                Dim pApLayer As ApLayer
                'input hru table
                Dim tableName As String
                ' The configured layer tagged SHRUTable defines the input table parameter.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SHRUTable", tableName, True, ApLayer.ApLayerType.apTypeTable, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNone, ApLayer.ApHas.apHasNone, Nothing)
                inputDETable = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_shru_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                Parameters.Add(inputDETable)
                m_hruIndex = 0
                ''''''''''''''''''''''''
                'hru pct_field
                ''''''''''''''''''''''''
                RunParams = ApConfigGP.GetGPParameterField(ApConfigGP.ReturnNumericFieldDomain(0), "", "pct_field", "Percent Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                RunParams.AddDependency("in_shru_table")
                Parameters.Add(RunParams)
                m_pctSubFieldIndex = 1
                Dim fcategory As String() = {""}
                ' Starts with a single empty category; the real choices are set as a coded domain
                ' by UpdateParameters.
                RunParams = ApConfigGP.GetGPParameterMultivalueString(Nothing, fcategory, "redcution_fields", "Reduction Fields", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                Parameters.Add(RunParams)

                m_hruReduFieldIndex = 2
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SHRUModTable", tableName, True, ApLayer.ApLayerType.apTypeTable, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.apHasNone, ApLayer.ApHas.apHasNone, Nothing)
                ' The output table parameter is defined from the layer tagged SHRUModTable, with
                ' tableName passed as its first argument.
                outputDETable = ApConfigGP.GetGPParameterFromApLayer(tableName, pApLayer, "out_modified_shru_table", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                Parameters.Add(outputDETable)
                m_hruModIndex = 3


                Return Parameters

            Catch ex As Exception

                ' Failures are only logged, and the property then returns Nothing after the
                ' Finally block.
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)

            Finally

                ' Forces a collection and waits for finalizers on every call, whether or not
                ' building succeeded, so unreferenced objects created here are finalized before
                ' returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
            Return Nothing
        End Get
    End Property
    '
    ' Validate method
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages

        Try

            ' Only the first call builds the parameter definitions that InternalValidate checks
            ' the values against.
            If (m_parameters Is Nothing) Then m_parameters = ParameterInfo


            ' The reduction-field domain is refreshed before validation so the chosen values are
            ' checked against the current input table.
            If updateValues Then UpdateParameters(paramvalues, envMgr)

            Dim messages As IGPMessages
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, messages)

            Return messages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            ' Any exception becomes a single error message with severity 2 instead of propagating
            ' to the framework.
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    ''' <summary>
    ''' Lists the input table's text and numeric fields as the choices for the reduction-fields
    ''' parameter. When the input value is empty, the existing domain is left as it was.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
        '
        ' Code placed here is executed once before validation on every execute of the tool.
        '
        Try
            Dim emp As IGPMessages
            m_parameters = paramvalues
            Dim gpParam As IGPParameter
            Dim gpValue As IGPValue
            Dim pParameterEdit5 As IGPParameterEdit
            Dim pDETable As IDETable
            Dim pCodedDomain As IGPCodedValueDomain = New GPCodedValueDomain
            Dim pField As IField
            gpParam = paramvalues.Element(m_hruIndex)

            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            pParameterEdit5 = paramvalues.Element(m_hruReduFieldIndex)
            m_gpUtilities.UnpackGPValue(pParameterEdit5)
            ' The domain is rebuilt only once an input table is chosen.
            If Not gpValue.IsEmpty() Then
                pDETable = m_gpUtilities.DecodeDETable(gpValue)


                For i As Long = 0 To pDETable.Fields.FieldCount - 1
                    pField = pDETable.Fields.Field(i)
                    ' Only string, integer, short integer, single and double fields qualify. For
                    ' example, a table with OBJECTID, an integer HRU_ID and a text Soil field
                    ' offers HRU_ID and Soil, since OBJECTID has the object ID type.
                    If pField.Type = esriFieldType.esriFieldTypeString Or _
                        pField.Type = esriFieldType.esriFieldTypeInteger Or _
                        pField.Type = esriFieldType.esriFieldTypeSmallInteger Or _
                        pField.Type = esriFieldType.esriFieldTypeSingle Or _
                        pField.Type = esriFieldType.esriFieldTypeDouble Then
                        ' Code and display name are both the field name, so the selected value
                        ' text is the field name itself.
                        pCodedDomain.AddStringCode(pField.Name, pField.Name)
                    End If

                Next
                ' A new domain replaces the old one on each call, so the choices follow the
                ' current input table.
                pParameterEdit5.Domain = pCodedDomain

            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing, so the messages from InternalValidate reach the caller unchanged.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
    End Sub

    ''' <summary>
    ''' Runs the tool. Every failure is reported as a severity 2 message, and execution stops at the
    ''' first one.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        '
        ' Code placed here is executed with results stored in the Output parameter.
        '
        Try
            ' Resolves the configuration the same way ParameterInfo does, because Execute can run
            ' in a fresh state.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)

            End If
            Dim iDebug As Integer = ApConfigBasic.ProgDebugLevel

            Dim aHashTb As New Hashtable
            Dim aApLayers As New ApLayers
            Dim aApLayer As ApLayer
            Dim aGPparam As IGPParameter
            Dim aGPvalue As IGPValue


            ''hru input
            aGPparam = paramvalues.Element(m_hruIndex)
            aGPvalue = m_gpUtilities.UnpackGPValue(aGPparam)

            ' The tags SHRUTable and SHRUModTable are the keys ConsolidateRowsWk looks up, and the
            ' hash table links each tag to its parameter value.
            aApLayer = aApLayers.Create("SHRUTable", True) 'required hru layer
            aApLayers.Add(aApLayer, aApLayer.TagName)
            aHashTb.Add(aApLayer.TagName, aGPvalue) 'gpvalue for hru, stream 

            ''hru model input
            aGPparam = paramvalues.Element(m_hruModIndex)
            aGPvalue = m_gpUtilities.UnpackGPValue(aGPparam)

            aApLayer = aApLayers.Create("SHRUModTable", False)
            aApLayers.Add(aApLayer, aApLayer.TagName)
            aHashTb.Add(aApLayer.TagName, aGPvalue)

            ''hru inpu field 
            aGPparam = paramvalues.Element(m_hruReduFieldIndex)
            Dim reductionFields As String
            ' The multivalue parameter arrives as one text with the chosen field names joined by
            ' ';', which ConsolidateRowsWk splits apart.
            reductionFields = m_gpUtilities.UnpackGPValue(aGPparam).GetAsText
            ''hru inpu field 
            aGPparam = paramvalues.Element(m_pctSubFieldIndex)
            Dim consolidateField As String
            consolidateField = m_gpUtilities.UnpackGPValue(aGPparam).GetAsText

            '' Open connection to table
            Dim exMessage As String
            Dim aApLayerSet As ApLayers 'dim model and layers
            ' Turns the tags and values into layers with open tables. A non-empty exMessage means
            ' resolution failed.
            aApLayerSet = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, aApLayers, aHashTb, exMessage, Nothing, "", False)
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Return
            End If
            ' The worker reports failure through exMessage; its return value is not used here.
            ConsolidateRowsWk(m_apProgMgr, aApLayerSet, reductionFields, consolidateField, ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString())
        End Try

    End Sub
    ''' <summary>
    ''' Returns Nothing, as GetRenderer does, so the default renderer is used.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer

    End Function

    ''' <summary>
    ''' Forwards to ParameterInfo, which builds a new array on each call.
    ''' </summary>
    Public ReadOnly Property ParameterInfo1 As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property
    Public ReadOnly Property DialogCLSID1 As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DisplayName
        Get
            Return DisplayName
        End Get
    End Property



    ''' <summary>
    ''' Forwards to Execute, so both interfaces run the same code.
    ''' </summary>
    Public Sub Execute1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Execute
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As ESRI.ArcGIS.esriSystem.IName Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.FullName
        Get
            Return FullName
        End Get
    End Property


    Public ReadOnly Property HelpContext1() As Integer Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpContext
        Get
            Return HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.HelpFile
        Get
            Return HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.IsLicensed
        Return IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.MetadataFile
        Get
            Return MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Name
        Get
            Return Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

    ''' <summary>
    ''' Copies the input table to the output path with CopyRows, then adds a text ConsolidateCode
    ''' field filled with each row's reduction-field values joined together. Each distinct code
    ''' becomes a where clause; for each group, one row keeps the summed percent and the others are
    ''' deleted. The helper field is then dropped. Returns exMessage on failure, which is also set
    ''' through the ByRef parameter, and Nothing on success.
    ''' </summary>
    Public Function ConsolidateRowsWk(ByVal apProgMgr As ApProgworkMgr, ByVal apLayers As ApLayers, ByVal reductionFields As String, ByVal consolidateField As String, _
    ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
    ByRef messages As IGPMessages, ByRef exMessage As String) As String
        ' Code placed here is executed with results stored in the Output parameter.
        '
        Dim cursor As ICursor
        Try

            Dim gpUtilities2 As IGPUtilities2 = New GPUtilitiesClass
            Dim apLayerSHRUTable As ApLayer = apLayers.GetApLayerByTagName("SHRUTable")
            Dim shruTable As ITable = apLayerSHRUTable.pTable
            Dim shruTableName As IDataset = CType(shruTable, IDataset)
            ' Refreshes the configured field indexes against the actual input table.
            apLayerSHRUTable.Fields.UpdateFieldsIndex(shruTable)
            Dim modelW1DTable As ITable = apLayers.GetApLayerByTagName("SHRUModTable").pTable
            Dim modelW1DTableName As IDataset = CType(modelW1DTable, IDataset)
            'gp used to create tables
            Dim gp As GeoProcessor = New GeoProcessor
            Dim gpResult As IGeoProcessorResult
            Dim gpValueArray As IVariantArray = New VarArray

            gpValueArray.Add(shruTableName.Workspace.PathName & "\" & shruTableName.BrowseName) 'input 
            gpValueArray.Add(modelW1DTableName.Workspace.PathName & "\" & modelW1DTableName.BrowseName)
            ' The input table itself is never edited; all later changes act on the copy. A maximum
            ' severity of 2 or more means an error.
            gpResult = gp.Execute("CopyRows_management", gpValueArray, trackcancel)
            If gpResult.MaxSeverity >= 2 Then
                exMessage = GDBHelper.ReturnGPMessages(gpResult)
                Return exMessage
            End If
            ' Reopened from its path so that later searches and edits work on the rows CopyRows
            ' just wrote.
            modelW1DTable = gpUtilities2.OpenTableFromString(modelW1DTableName.Workspace.PathName & "\" & modelW1DTableName.BrowseName)
            ' This index is taken from the copy once it is written, because the copy's field
            ' order may differ from the input's.
            Dim pctSubIndex As Long = modelW1DTable.FindField(consolidateField)

            Dim consolidateCodeField As String = "ConsolidateCode"
            ' The helper field is added only when absent; an existing field with that name is
            ' reused and overwritten by CalculateField.
            If modelW1DTable.FindField(consolidateCodeField) = -1 Then
                Dim codeField = New ApField
                codeField.Name = consolidateCodeField
                codeField.TagName = consolidateCodeField
                codeField.FieldType = esriFieldType.esriFieldTypeString
                If Not ApConfigGP.AddFieldGP(modelW1DTableName.Workspace.PathName & "\" & modelW1DTableName.BrowseName, codeField, exMessage) Then
                    messages.AddError(2, exMessage)
                    Return Nothing
                End If
            End If

            ' Field names are split in the order chosen, and that order fixes the order of the
            ' parts in each code.
            Dim reductionFieldsArr() As String = reductionFields.Split(";")
            Dim consolidateFieldArr() As String
            Dim reductField As String
            Dim fieldIndex, i As Long
            Dim fieldType As esriFieldType
            ' Maps each reduction field to "String" or "Number", which decides whether its value
            ' is quoted in the where clause.
            Dim rfieldType As New Hashtable
            For i = 0 To reductionFieldsArr.GetLength(0) - 1
                If i = 0 Then
                    ' For fields A and B the expression reads !A! + "<US>" + !B!, where <US> is the
                    ' unit separator character ChrW(31) itself. The code value is
                    ' later split on that character and its parts are matched to reductionFieldsArr by
                    ' position, so the field order here must match that split.
                    reductField = "!" & reductionFieldsArr(i) & "!"
                Else
                    reductField = reductField & " + """ & ChrW(31) & """ + !" & reductionFieldsArr(i) & "!"
                End If
                ' Field types are read from the copy, because the where clauses are run against
                ' it.
                fieldIndex = modelW1DTable.FindField(reductionFieldsArr(i))
                fieldType = modelW1DTable.Fields.Field(fieldIndex).Type

                If fieldType = esriFieldType.esriFieldTypeString Then
                    rfieldType.Add(reductionFieldsArr(i), "String")
                Else
                    rfieldType.Add(reductionFieldsArr(i), "Number")
                End If
            Next
            'end of preprocessing
            '
            gpValueArray = New VarArray
            gpValueArray.Add(modelW1DTableName.Workspace.PathName & "\" & modelW1DTableName.BrowseName)
            gpValueArray.Add(consolidateCodeField)
            gpValueArray.Add(reductField)
            ' The expression built above is evaluated as Python; with one reduction field it is
            ' just that field, such as !Soil!.
            gpValueArray.Add("PYTHON")
            '
            gpResult = gp.Execute("CalculateField_management", gpValueArray, trackcancel)
            If gpResult.MaxSeverity >= 2 Then

                exMessage = GDBHelper.ReturnGPMessages(gpResult)
                Return exMessage
            End If
            Dim dstat As IDataStatistics
            ' First full scan over the copy, where UniqueValues gives each distinct code once.
            cursor = modelW1DTable.Search(Nothing, False)

            dstat = New DataStatistics
            dstat.Field = consolidateCodeField
            dstat.Cursor = cursor
            Dim enumVar As IEnumerator

            enumVar = dstat.UniqueValues

            ' Keys are where clauses, one for each distinct code.
            Dim consolidateRows As New Hashtable
            Dim row2consolidate As String
            Dim row2consolidateArr() As String
            Dim row2Consolidates As Long

            While enumVar.MoveNext
                row2consolidate = ""
                ' The code value is split on the unit separator character that joined the
                ' field values, so a ';' inside a value does not add parts.
                row2consolidateArr = enumVar.Current.ToString().Split(ChrW(31)) 'get value into array
                For i = 0 To row2consolidateArr.GetLength(0) - 1
                    If i = 0 Then
                        If rfieldType.Item(reductionFieldsArr(i)) = "String" Then
                            ' Text values are quoted and have single quotes doubled, so a'b
                            ' becomes 'a''b'. For fields Soil;Slope and a code with parts A and 3,
                            ' the clause becomes Soil = 'A' AND Slope = 3.
                            row2consolidate = reductionFieldsArr(i) & " = '" & row2consolidateArr(i).Replace("'", "''") & "'"
                        Else
                            ' Numeric values are inserted unquoted, exactly as they appear in the
                            ' code text.
                            row2consolidate = reductionFieldsArr(i) & " = " & row2consolidateArr(i) & ""
                        End If

                    Else
                        If rfieldType.Item(reductionFieldsArr(i)) = "String" Then
                            row2consolidate = row2consolidate & " AND " & reductionFieldsArr(i) & " = '" & row2consolidateArr(i).Replace("'", "''") & "'"
                        Else
                            row2consolidate = row2consolidate & " AND " & reductionFieldsArr(i) & " = " & row2consolidateArr(i) & ""
                        End If


                    End If

                Next
                consolidateRows.Add(row2consolidate, row2consolidate)
            End While
            ' Releases the scan cursor and statistics object before rows are edited.
            If Not cursor Is Nothing Then
                Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If
            If Not dstat Is Nothing Then
                Marshal.ReleaseComObject(dstat)
                dstat = Nothing
            End If
            Dim row, rowDel As IRow
            Dim rowmax As Double
            Dim consolidFiledValue, consolidValue As Object
            Dim qFilter As IQueryFilter
            Dim consolidSum As Double
            Dim iStepPro As IStepProgressor 'IStepProgressor

            ' If trackcancel does not also support IStepProgressor, the cast fails silently and no
            ' progress is shown.
            Try
                If trackcancel IsNot Nothing Then
                    iStepPro = trackcancel
                End If
            Catch ex As Exception
            End Try

            If Not iStepPro Is Nothing Then
                ' Set the properties of the step progressor.
                iStepPro.MinRange = 0
                ' One progress step for each group.
                iStepPro.MaxRange = consolidateRows.Count
                iStepPro.StepValue = 1
                iStepPro.Message = "Consolidating rows with same attributes.."
                iStepPro.Position = 0
                ' Show the progress dialog.
                iStepPro.Show()
            End If
            messages.AddMessage("Consolidating rows with same attributes..")
            ' Hashtable key order is unspecified, so groups are processed in no fixed order. Each
            ' group's edits depend only on its own rows.
            For Each row2consolidate In consolidateRows.Keys
                If Not trackcancel Is Nothing Then
                    ' Groups already done keep their merged rows when the user cancels, and the
                    ' helper field is not removed.
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If
                qFilter = New QueryFilter
                qFilter.WhereClause = row2consolidate
                cursor = modelW1DTable.Search(qFilter, False)
                dstat = New DataStatistics
                dstat.Field = consolidateField
                dstat.Cursor = cursor
                ' Sum and maximum of the percent field over the rows in this group.
                Dim pStats As IStatisticsResults = dstat.Statistics

                consolidSum = pStats.Sum
                rowmax = pStats.Maximum

                If Not cursor Is Nothing Then
                    Marshal.ReleaseComObject(cursor)
                    cursor = Nothing
                End If
                ' Searches the group a second time, since the statistics pass used up the first
                ' cursor.
                cursor = modelW1DTable.Search(qFilter, False)
                rowDel = cursor.NextRow
                Dim maxKept As Boolean = False
                While Not rowDel Is Nothing
                    consolidValue = rowDel.Value(pctSubIndex)
                    ' Rows whose percent is null are neither deleted nor merged into the kept row.
                    If Not IsDBNull(consolidValue) Then
                        ' The first row whose percent equals the group maximum keeps its place and
                        ' takes the sum. For example, 10, 30 and 30 leave one row holding 70.
                        ' Every other row in the group is
                        ' deleted.
                        If maxKept OrElse consolidValue <> rowmax Then
                            rowDel.Delete()
                        Else
                            rowDel.Value(pctSubIndex) = consolidSum
                            rowDel.Store()
                            maxKept = True
                        End If
                    End If
                    rowDel = cursor.NextRow

                End While

                If Not cursor Is Nothing Then
                    Marshal.ReleaseComObject(cursor)
                    cursor = Nothing
                End If
                If Not dstat Is Nothing Then
                    Marshal.ReleaseComObject(dstat)
                    dstat = Nothing
                End If

                If Not iStepPro Is Nothing Then
                    ' Advances progress once for each finished group.
                    iStepPro.Step()
                End If
            Next
            If Not iStepPro Is Nothing Then
                iStepPro.Hide()
            End If
            'removing the consolidate code support field
            gpValueArray = New VarArray
            gpValueArray.Add(modelW1DTableName.Workspace.PathName & "\" & modelW1DTableName.BrowseName)
            gpValueArray.Add(consolidateCodeField)
            ' Removes the helper code field after all groups are merged.
            gp.Execute("DeleteField_management", gpValueArray, trackcancel)
            '
        Catch ex As Exception
            ' Exceptions are returned as text through both exMessage and the return value.
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Releases whichever cursor is still open, including after early returns from inside
            ' the loop.
            If Not cursor Is Nothing Then
                Marshal.ReleaseComObject(cursor)
                cursor = Nothing
            End If
        End Try

    End Function
End Class
