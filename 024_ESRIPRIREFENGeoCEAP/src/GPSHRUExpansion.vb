' Runs a geoprocessing tool that joins a SHRU table to an expansion table on a shared field (and
' optionally a region field), copies the joined rows into an output table, and then scales the
' SHRU percent field by the expansion percent. ParameterInfo builds seven parameters and records
' each one's position in the index fields. Validate, UpdateMessages and Execute read parameter
' values by those positions, and all three use m_gpUtilities, which only ParameterInfo creates, so
' ParameterInfo must run on the same instance first. Execute resolves the two input tables and the
' output table to ApLayers and hands them to SHRUExpansionWk. That method runs MakeQueryTable,
' CopyRows and CalculateField in that order and stops at the first failure. The IGPFunction2
' members at the end forward to the public members.
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports System.IO

Public Class GPSHRUExpansion
    Implements IGPFunction2

    ''' <summary>
    ''' Only ParameterInfo creates this, yet Validate, UpdateMessages and Execute all call through
    ''' it without a null check.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Validate fills this from ParameterInfo on first use; UpdateMessages then replaces it with
    ''' the live values array, so later Validate calls hand those values to InternalValidate as the
    ''' parameter definitions.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "SHRUExpansion_archydro.xml"
    ''' <summary>
    ''' Stored as Long but returned through the Integer HelpContext property; the value is below
    ''' Integer.MaxValue, so the narrowing conversion succeeds.
    ''' </summary>
    Private m_helpContextID As Long = 60090003
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' On the first call this is still Nothing when passed to GetProgMgrInMap; it gets a value only
    ''' when LoadXml runs because no manager was found in the map.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Each index field must equal the position at which ParameterInfo adds the matching parameter;
    ''' Execute and UpdateMessages read paramvalues only through these, so reordering the Add calls
    ''' means updating them together.
    ''' </summary>
    Private m_hruExpTableIndex As Integer
    Private m_hruIndex As Integer
    Private m_hruPctFieldIndex As Integer
    Private m_hruExpansionPctFieldIndex As Integer
    Private m_hruExpansionFieldIndex As Integer
    Private m_hruRegionFieldIndex As Integer
    Private m_outputIndex As Integer

    Public ReadOnly Property Name() As String
        Get
            Return "SHRUExpansion"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            Return "SHRU Expansion"
        End Get
    End Property

    Public ReadOnly Property FullName() As IName
        Get
            Dim factory As IGPFunctionFactory = New GPFunctionFactoryGeoCEAP
            Return DirectCast(factory.GetFunctionName("SHRUExpansion"), IName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray
        Get
            Try
                ' The utilities object is kept for the life of the instance, so repeated
                ' ParameterInfo calls reuse it.
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = CType(New GPUtilities, IGPUtilities2)
                End If

                ' A manager already registered in the map supplies the project name; otherwise a
                ' new one loads the tool configuration from the application folder and
                ' m_ahProjName keeps its previous value.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                'create parameters array
                Dim [paramArray] As IArray = New ESRI.ArcGIS.esriSystem.Array
                Dim inParameter As IGPParameterEdit3 = New GPParameter
                Dim outParameter As IGPParameterEdit3 = New GPParameter

                Dim apLyr As ApLayer
                Dim errMess As String
                apLyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SHRUTable", errMess, True, ApLayer.ApLayerType.ApTableType, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApUnknown, ApLayer.ApHas.ApUnknown, Nothing)
                inParameter = ApConfigGP.GetGPParameterFromApLayer("", apLyr, "in_shru_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(inParameter) 'index 0

                'add field
                m_hruIndex = 0
                ' The same domain object is shared by both percent-field parameters.
                Dim fldDomain As IGPDomain = ApConfigGP.ReturnNumericFieldDomain(0)
                inParameter = ApConfigGP.GetGPParameterField(fldDomain, "", "shru_pct_field", "SHRU Percent Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                ' The dependency makes the field picker list the fields of whatever table the user
                ' chose for in_shru_table.
                inParameter.AddDependency("in_shru_table")
                [paramArray].Add(inParameter) 'index 1
                m_hruPctFieldIndex = 1

                apLyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SHRUExpTable", errMess, True, ApLayer.ApLayerType.ApTableType, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApUnknown, ApLayer.ApHas.ApUnknown, Nothing)
                inParameter = ApConfigGP.GetGPParameterFromApLayer("", apLyr, "in_shru_expansion_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(inParameter) 'index 2
                m_hruExpTableIndex = 2

                inParameter = ApConfigGP.GetGPParameterField(fldDomain, "", "expansion_pct_field", "Expansion Table Percent Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                inParameter.AddDependency("in_shru_expansion_table")
                [paramArray].Add(inParameter)
                m_hruExpansionPctFieldIndex = 3

                ' This field's picker lists the expansion table, but SHRUExpansionWk also requires
                ' a field of the same name in the SHRU table, because the join compares the two
                ' columns by name.
                inParameter = ApConfigGP.GetGPParameterField(Nothing, "", "expansion_field", "Expansion Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                inParameter.AddDependency("in_shru_expansion_table")
                [paramArray].Add(inParameter)
                m_hruExpansionFieldIndex = 4

                apLyr = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SHRUModTable", errMess, True, ApLayer.ApLayerType.ApTableType, esriGeometryType.esriGeometryPoint, ApLayer.ApHas.ApUnknown, ApLayer.ApHas.ApUnknown, Nothing)
                outParameter = ApConfigGP.GetGPParameterFromApLayer(errMess, apLyr, "out_modified_shru_table", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(outParameter) 'index 5
                m_outputIndex = 5

                ' Optional field to pass through
                inParameter = ApConfigGP.GetGPParameterField(Nothing, "", "region_field", "Region Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                inParameter.AddDependency("in_shru_expansion_table")
                [paramArray].Add(inParameter)
                m_hruRegionFieldIndex = 6

                Return [paramArray]
            Catch ex As System.Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Finally runs after the Return too, so a full collection and finalizer wait
                ' happen on every call, including successful ones.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Try
            ' The definitions are built once per instance here; after that, m_parameters holds
            ' whatever UpdateMessages last stored.
            If m_parameters Is Nothing Then
                m_parameters = ParameterInfo
            End If

            ' UpdateParameters has an empty body, so this call changes nothing.
            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            'After calling UpdateParameters(), call UpdateMessages() to 
            'validate any new changes in geoprocessing environment or input parameter values
            Dim messages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            UpdateMessages(paramvalues, envMgr, messages)

            Return messages
        Catch ex As System.Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            ' Later Validate calls pass this array to InternalValidate as the parameter
            ' definitions.
            m_parameters = paramvalues

            ' An empty optional region field has its validation message replaced by the text
            ' "Optional", whatever InternalValidate put there.
            Dim param As IGPParameter = CType(paramvalues.Element(m_hruRegionFieldIndex), IGPParameter)
            If m_gpUtilities.UnpackGPValue(param).IsEmpty Then
                Messages.ReplaceMessage(m_hruRegionFieldIndex, "Optional")
            End If

            If CType(Messages, IGPMessage).IsError Then
                Return
            End If
        Catch ex As System.Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
        Try
            ' The manager is resolved the same way as in ParameterInfo, so Execute works whether
            ' or not the tools were added to the map.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            If m_apProgMgr Is Nothing Then
                'no m_apProgMgr found, which means that the user does not add Arc Hydro Tools into the map yet
                'a completely new one
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath + "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            'prepare DebugLevel
            Dim debugLevel As Integer = ApConfigBasic.ProgDebugLevel

            ' Initialize Local Variables        
            Dim apLayersIn As ApLayers
            Dim apLayerIn As ApLayer
            Dim gpParam As IGPParameter, gpValue As IGPValue

            Dim hruCollection As Collections.Hashtable
            Dim hruFieldName As String
            Dim hruPctFieldName As String
            Dim hruExpPctFieldName As String
            Dim hruRegionFieldName As String
            Dim exMessage As String

            ' The hashtable maps each ApLayer tag to the user's GP value; Hashtable.Add throws on
            ' a repeated key, so the three tags must stay distinct.
            hruCollection = New System.Collections.Hashtable
            apLayersIn = New ApLayers

            'SHRU Table
            gpParam = CType(paramvalues.Element(m_hruIndex), IGPParameter)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            apLayerIn = apLayersIn.Create("SHRUTable", True)
            apLayersIn.Add(apLayerIn, apLayerIn.TagName)
            hruCollection.Add(apLayerIn.TagName, gpValue)

            'SHRU Expansion Table
            gpParam = CType(paramvalues.Element(m_hruExpTableIndex), IGPParameter)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            apLayerIn = apLayersIn.Create("SHRUExpTable", True)
            apLayersIn.Add(apLayerIn, apLayerIn.TagName)
            hruCollection.Add(apLayerIn.TagName, gpValue)

            'output HRU table
            gpParam = CType(paramvalues.Element(m_outputIndex), IGPParameter)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            ' The output layer is created with False, while both inputs use True.
            apLayerIn = apLayersIn.Create("SHRUModTable", False)
            apLayersIn.Add(apLayerIn, apLayerIn.TagName)
            hruCollection.Add(apLayerIn.TagName, gpValue)

            gpParam = CType(paramvalues.Element(m_hruExpansionFieldIndex), IGPParameter)
            ' Field parameters are read as plain text names and passed to SHRUExpansionWk, which
            ' builds SQL and field lists from them.
            hruFieldName = m_gpUtilities.UnpackGPValue(gpParam).GetAsText

            gpParam = CType(paramvalues.Element(m_hruPctFieldIndex), IGPParameter)
            hruPctFieldName = m_gpUtilities.UnpackGPValue(gpParam).GetAsText

            gpParam = CType(paramvalues.Element(m_hruExpansionPctFieldIndex), IGPParameter)
            hruExpPctFieldName = m_gpUtilities.UnpackGPValue(gpParam).GetAsText

            gpParam = CType(paramvalues.Element(m_hruRegionFieldIndex), IGPParameter)
            gpValue = m_gpUtilities.UnpackGPValue(gpParam)
            ' An empty string is the signal SHRUExpansionWk uses to skip both the region existence
            ' check and the region join condition.
            If gpValue Is Nothing Then
                hruRegionFieldName = ""
            Else
                hruRegionFieldName = gpValue.GetAsText
            End If


            ' The returned ApLayers must carry the tags SHRUTable, SHRUExpTable and SHRUModTable,
            ' because SHRUExpansionWk looks each one up by tag.
            Dim resultTable As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName,
                                                                                  apLayersIn, hruCollection, exMessage, Nothing, "", False)
            ' exMessage starts as Nothing, and VB string comparison treats Nothing as equal to "",
            ' so an untouched message does not count as an error.
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Return
            End If

            ' The returned status string is discarded; failure reaches the user only through
            ' exMessage, which SHRUExpansionWk fills on every error path and clears on success.
            SHRUExpansionWk(m_apProgMgr, resultTable, hruFieldName, hruPctFieldName, hruExpPctFieldName, hruRegionFieldName,
                     ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)

            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Return
            End If

        Catch ex As System.Exception
            ' The full exception text, stack trace included, goes both to the log and to the tool
            ' messages.
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        End Try
    End Sub

#Region "Functions used to create the HRU Expansion table"
    ''' <summary>
    ''' Returns either a success string or error text; on error the same text is also written to
    ''' exMessage. Each step returns at the first failure, so if CalculateField fails, the copied
    ''' rows stay in the output table with unscaled percents.
    ''' </summary>
    Public Function SHRUExpansionWk(ByVal apProgMgr As ApProgworkMgr, ByVal apLayers As ApLayers,
                        ByVal expansionField As String, ByVal hruPctField As String, ByVal expPctField As String, ByVal regionField As String,
                        ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel,
                        ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim gpUtils As IGPUtilities2
        gpUtils = New GPUtilities

        Try
            Dim apLayerHru As ApLayer
            Dim pTable As ITable
            Dim pDSet As IDataset

            apLayerHru = apLayers.GetApLayerByTagName("SHRUTable")
            pTable = apLayerHru.pTable
            pDSet = CType(pTable, IDataset)
            ' Field indexes are refreshed against the live table before any FindField-based
            ' checks.
            apLayerHru.Fields.UpdateFieldsIndex(pTable)

            ' The expansion field is only checked in the SHRU table; the join expression below
            ' also names it on the expansion table.
            If pTable.FindField(expansionField) = -1 Then
                exMessage = expansionField & " field not found in " & apLayerHru.Name
                Return exMessage
            End If
            If regionField <> "" Then
                If pTable.FindField(regionField) = -1 Then
                    exMessage = regionField & " field not found in " & apLayerHru.Name
                    Return exMessage
                End If
            End If

            Dim apLayerExp As ApLayer
            Dim pTableExp As ITable
            Dim pDSetExp As IDataset
            apLayerExp = apLayers.GetApLayerByTagName("SHRUExpTable")
            pTableExp = apLayerExp.pTable
            pDSetExp = CType(pTableExp, IDataset)
            apLayerExp.Fields.UpdateFieldsIndex(pTableExp)

            Dim apLayerMerged As ApLayer
            Dim pTableMerged As ITable
            Dim pDSetMerged As IDataset
            apLayerMerged = apLayers.GetApLayerByTagName("SHRUModTable")
            pTableMerged = apLayerMerged.pTable
            pDSetMerged = CType(pTableMerged, IDataset)
            apLayerMerged.Fields.UpdateFieldsIndex(pTableMerged)

            ' In the query table, keep all the fields
            Dim gp As GeoProcessor
            gp = New GeoProcessor
            Dim result As IGeoProcessorResult
            Dim inTables As String
            inTables = apLayerHru.Name & ";" & apLayerExp.Name

            ' Use a hashtable to prevent field name collisions
            Dim expFieldList As New Hashtable

            ' Include all fields from SHRUExpTable
            Dim i As Long
            Dim pField As IField
            ' Expansion-table fields are added first, so when both tables share a field name the
            ' output column comes from the expansion table. Only editable, non-geometry, non-OID
            ' fields are kept. For example, a PCT field in both tables maps PCT to ExpDataset.PCT.
            For i = 0 To pTableExp.Fields.FieldCount - 1
                pField = pTableExp.Fields.Field(i)
                If pField.Editable AndAlso pField.Type <> esriFieldType.esriFieldTypeGeometry AndAlso pField.Type <> esriFieldType.esriFieldTypeOID Then
                    If Not expFieldList.ContainsKey(pField.Name) Then
                        expFieldList.Add(pField.Name, pDSetExp.Name & "." & pField.Name)
                    End If
                End If
            Next i

            ' Include all fields from SHRUTable that haven't been added already
            For i = 0 To pTable.Fields.FieldCount - 1
                pField = pTable.Fields.Field(i)
                If pField.Editable AndAlso pField.Type <> esriFieldType.esriFieldTypeGeometry AndAlso pField.Type <> esriFieldType.esriFieldTypeOID Then
                    If Not expFieldList.ContainsKey(pField.Name) Then
                        expFieldList.Add(pField.Name, pDSet.Name & "." & pField.Name)
                    End If
                End If
            Next i

            ' Convert to a semicolon delimited list
            Dim joinFields As String
            Dim key As String
            ' i is reused as a first-item flag. Each entry has the form Dataset.Field 'Field', so
            ' a SHRU field CODE contributes "HruDataset.CODE 'CODE'". Hashtable key order is not
            ' the tables' field order, so output column order is unspecified.
            i = 0
            For Each key In expFieldList.Keys
                If i = 0 Then
                    joinFields = expFieldList.Item(key) & " '" & key & "'"
                Else
                    joinFields = joinFields & ";" & expFieldList.Item(key) & " '" & key & "'"
                End If
                i = i + 1
            Next

            Dim joinExpression As String
            ' With field HRU_ID and region REG this gives "ExpDataset.HRU_ID = HruDataset.HRU_ID
            ' AND ExpDataset.REG = HruDataset.REG". Only matching pairs produce rows, so a SHRU
            ' row with three expansion matches yields three output rows, and an unmatched SHRU row
            ' yields none.
            joinExpression = pDSetExp.Name & "." & expansionField & " = " & pDSet.Name & "." & expansionField

            If regionField <> "" Then
                joinExpression = joinExpression & " AND " & pDSetExp.Name & "." & regionField & " = " & pDSet.Name & "." & regionField
            End If

            ' A fresh temporary base name is used as a query table name that is
            ' unlikely to clash with an existing one.
            Dim tempName As String = ESRI.PRIREFEN.ApHydro.RasterHelper.GetTempBaseName()
            Dim variantArray As IVariantArray

            ' Arguments follow MakeQueryTable's order: input tables, output name, key option, key
            ' field (empty because no key is used), field list, where clause.
            variantArray = New ESRI.ArcGIS.esriSystem.VarArray
            variantArray.Add(inTables)
            variantArray.Add(tempName)
            variantArray.Add("NO_KEY_FIELD")
            variantArray.Add("")
            variantArray.Add(joinFields)
            variantArray.Add(joinExpression)

            ' No cancel tracker is passed, so this step cannot be cancelled; errors are detected
            ' through the result's maximum severity.
            result = gp.Execute("MakeQueryTable_management", variantArray, Nothing)
            If result.MaxSeverity >= esriGPMessageSeverity.esriGPMessageSeverityError Then
                exMessage = ESRI.PRIREFEN.ApHydro.GDBHelper.ReturnGPMessages(result)
                Return exMessage
            End If

            ' Save rows to a permanent layer
            variantArray = New ESRI.ArcGIS.esriSystem.VarArray
            ' The destination path is the output dataset's workspace path joined with its browse
            ' name, so the copy lands at the location the resolved output layer points to.
            variantArray.Add(tempName)
            variantArray.Add(pDSetMerged.Workspace.PathName & "\" & pDSetMerged.BrowseName)
            result = gp.Execute("CopyRows_management", variantArray, trackcancel)
            If result.MaxSeverity >= esriGPMessageSeverity.esriGPMessageSeverityError Then
                exMessage = ESRI.PRIREFEN.ApHydro.GDBHelper.ReturnGPMessages(result)
                Return exMessage
            End If

            ' Compute new areas
            variantArray = New ESRI.ArcGIS.esriSystem.VarArray
            ' The expression overwrites the percent field in the output. For example, 40 in the
            ' SHRU percent and 25 in the expansion percent give 40 * 25 / 100 = 10. Both names
            ' must exist in the copied table under their bare names, and if the expansion table
            ' also has a field named like hruPctField, that copy is the one scaled.
            variantArray.Add(pDSetMerged.Workspace.PathName & "\" & pDSetMerged.BrowseName)
            variantArray.Add(hruPctField)
            variantArray.Add("[" & hruPctField & "] * [" & expPctField & "]/100")
            result = gp.Execute("CalculateField_management", variantArray, trackcancel)
            If result.MaxSeverity >= esriGPMessageSeverity.esriGPMessageSeverityError Then
                exMessage = ESRI.PRIREFEN.ApHydro.GDBHelper.ReturnGPMessages(result)
                Return exMessage
            End If

            ' Clearing exMessage is what tells Execute the run succeeded.
            exMessage = ""
            Return "SHRU expansion completed successfully!"

        Catch ex As Exception
            ' Any exception closes an open edit session through CleanupEditSession before the text
            ' is returned.
            gpUtils.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        End Try
    End Function

#End Region


#Region "ESRI Added Functions"


    ''' <summary>
    ''' These explicit interface members forward to the public ones, so callers through IGPFunction2
    ''' or through the class get the same behaviour.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function
    ''' <summary>
    ''' Each read rebuilds the parameter array and re-resolves the progwork manager and index
    ''' fields.
    ''' </summary>
    Public ReadOnly Property ParameterInfo1() As ESRI.ArcGIS.esriSystem.IArray Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.ParameterInfo
        Get
            Return ParameterInfo
        End Get
    End Property
    Public ReadOnly Property DialogCLSID1() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.DialogCLSID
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
    ''' Execute catches its own exceptions and reports them through message, so nothing propagates
    ''' to the geoprocessing framework from here.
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
    ''' <summary>
    ''' Validate never throws; exceptions come back as an error message set.
    ''' </summary>
    Public Function Validate1(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.Validate
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

#End Region 'ESRI Added Functions

End Class
