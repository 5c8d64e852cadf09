' Implements a geoprocessing tool that, for each distinct value of a reduction field (optionally
' paired with each distinct value of a group field), keeps only the rows of a copied SHRU table
' whose percent value equals the largest percent in that set. It then spreads the percent of the
' deleted rows evenly over the rows that remain. ParameterInfo defines five parameters and records
' their positions in index fields; Validate and UpdateMessages check the values, and Execute reads
' them by those positions. Execute resolves the input and output tables through the ApFramework
' configuration and hands them to MaxAreaReductionWk, which copies the input table, measures
' maxima on the input and edits only the copy.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' The index fields are set only when ParameterInfo runs and are all zero before that, so Execute
''' and UpdateMessages depend on ParameterInfo having run on the same instance, which Validate
''' triggers when m_parameters is Nothing.
''' </summary>
<System.CLSCompliant(false)> _
Public Class GPMaxAreaReduction
    Implements IGPFunction2


    'Private variables
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Parameter definitions passed to InternalValidate; filled lazily from ParameterInfo in
    ''' Validate and then overwritten with the caller's values in UpdateMessages.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "MaxAreaReduction_archydro.xml"
    Private m_helpContextID As Long = 60090003

    ''' <summary>
    ''' Configuration state shared by ParameterInfo and Execute: both refresh m_apProgMgr and either
    ''' load ArcHydroTools.xml (setting m_ahdName and m_configNodeName) or, when the manager comes
    ''' from the map, take m_ahProjName from the map element name.
    ''' </summary>
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of each parameter in the array built by ParameterInfo: 0 input table, 1 percent
    ''' field, 2 reduction field, 3 output table, 4 optional group field.
    ''' </summary>
    Private m_hruIndex As Integer
    Private m_hruModIndex As Integer
    Private m_pctSubFieldIndex As Integer
    Private m_hruReduFieldIndex As Integer
    Private m_hruGroupFieldIndex As Integer

#Region "GPTool Implementation"

#Region "Properties"

    Public ReadOnly Property Name() As String
        Get
            Return "MaxAreaReduction"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String
        Get
            Return "Maximum Area Reduction"
        End Get
    End Property

    ''' <summary>
    ''' Asks the package's function factory for the name object registered under the same string
    ''' that Name returns.
    ''' </summary>
    Public ReadOnly Property FullName() As ESRI.ArcGIS.esriSystem.IName
        Get
            Dim aFactoryGeoCEAF As IGPFunctionFactory = New GPFunctionFactoryGeoCEAP
            Return aFactoryGeoCEAF.GetFunctionName("MaxAreaReduction")
        End Get
    End Property
    Function GetRenderer(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object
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

    Public ReadOnly Property DialogCLSID() As ESRI.ArcGIS.esriSystem.UID
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Builds the tool's five parameters in a fixed order and records each position in an index
    ''' field; on any exception it logs the error and returns Nothing, because the Catch path has no
    ''' Return.
    ''' </summary>
    Public ReadOnly Property ParameterInfo() As ESRI.ArcGIS.esriSystem.IArray
        Get
            'return the array
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilitiesClass
                End If

                '0--Input SHRU Table
                '1--Percent Field
                '2--Reduction Field
                '3--Output SHRU Table
                '4--Output Group Table

                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                ' Without a map-hosted manager, a fresh manager loads ArcHydroTools.xml from the
                ' application path, and the node name it returns is kept for the layer lookups
                ' below; m_ahProjName is then left as it was.
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    ' With a manager from the map, the project name is the map's element name,
                    ' which GetApLayer uses together with the node name to pick configured layers.
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If
                Dim aryObjects As IArray = New ArrayClass
                Dim pGPParamTemp As IGPParameterEdit3 = New GPParameterClass
                Dim pGPParam As IGPParameterEdit3 = New GPParameterClass
                Dim pAppLayerName As String

                '1--Input SHRU Table
                Dim pApLayer As ApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SHRUTable", pAppLayerName, True)
                ' The input table parameter is built from the configured SHRUTable layer with an
                ' empty default name.
                pGPParamTemp = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_shru_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                aryObjects.Add(pGPParamTemp)
                m_hruIndex = 0
                '2--Percent Field
                pGPParamTemp = ApConfigGP.GetGPParameterField(ApConfigGP.ReturnNumericFieldDomain, "", "pct_field", "Percent Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                ' Depending on in_shru_table makes the field list come from the chosen input
                ' table; the percent field is limited to the numeric field domain, while the
                ' reduction and group fields below get no domain.
                pGPParamTemp.AddDependency("in_shru_table")
                aryObjects.Add(pGPParamTemp)
                m_pctSubFieldIndex = 1

                '3--Reduction Field
                pGPParamTemp = ApConfigGP.GetGPParameterField(Nothing, "", "redcution_field", "Reduction Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pGPParamTemp.AddDependency("in_shru_table")
                aryObjects.Add(pGPParamTemp)
                m_hruReduFieldIndex = 2

                '4--Output SHRU Table
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SHRUModTable", pAppLayerName, True)
                ' Unlike the input, the output parameter gets pAppLayerName, as left by the
                ' SHRUModTable lookup, as its first argument.
                pGPParam = ApConfigGP.GetGPParameterFromApLayer(pAppLayerName, pApLayer, "out_modified_shru_table", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired)
                aryObjects.Add(pGPParam)
                m_hruModIndex = 3

                '5--Group Field
                pGPParamTemp = ApConfigGP.GetGPParameterField(Nothing, "", "group_field", "Group Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                ' The group field is the only optional parameter; UpdateMessages and Execute treat
                ' it as absent when it is empty.
                pGPParamTemp.AddDependency("in_shru_table")
                aryObjects.Add(pGPParamTemp)
                m_hruGroupFieldIndex = 4

                Return aryObjects
            Catch ex As Exception

                Call ApConfig.Write2Log(ex.ToString, False)
            Finally

                ' Runs whether or not the getter succeeded, forcing a collection and waiting for
                ' finalizers so runtime wrappers of COM objects created here can be released
                ' before returning.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Lazily builds the parameter definitions, lets InternalValidate check the values, then lets
    ''' UpdateMessages adjust the result; any exception becomes a message set holding a single error
    ''' with code 2.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal updateValues As Boolean, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) As ESRI.ArcGIS.Geodatabase.IGPMessages
        Try
            If m_parameters Is Nothing Then m_parameters = ParameterInfo
            If updateValues Then Call UpdateParameters(paramvalues, envMgr)

            Dim aMessages As IGPMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)
            Call UpdateMessages(paramvalues, envMgr, aMessages)
            Validate = aMessages
        Catch ex As Exception

            ApConfig.Write2Log(ex.ToString, False)
            Dim errMessages As ESRI.ArcGIS.Geodatabase.IGPMessages = New ESRI.ArcGIS.Geodatabase.GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try


    End Function

    ''' <summary>
    ''' Has no body, so an updateValues pass from Validate changes no parameter values.
    ''' </summary>
    Public Sub UpdateParameters(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateParameters

    End Sub

    ''' <summary>
    ''' Stores the current values as m_parameters, so later Validate calls pass these values to
    ''' InternalValidate as the definitions, and replaces the message of an empty group field with
    ''' the text Optional.
    ''' </summary>
    Public Sub UpdateMessages(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal pEnvMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal Messages As ESRI.ArcGIS.Geodatabase.IGPMessages) Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.UpdateMessages
        Try
            m_parameters = paramvalues
            Dim gpParam As IGPParameter = paramvalues.Element(m_hruGroupFieldIndex)

            If m_gpUtilities.UnpackGPValue(gpParam).IsEmpty Then Messages.ReplaceMessage(m_hruGroupFieldIndex, "Optional")

            If CType(Messages, IGPMessage).IsError Then
                Exit Sub
            End If

        Catch ex As Exception

            ApConfig.Write2Log(ex.ToString, False)
        End Try


    End Sub

    ''' <summary>
    ''' Reads the five values by the indexes set in ParameterInfo, resolves the input and output
    ''' tables and runs MaxAreaReductionWk; any failure is logged and reported as an error with code
    ''' 2, and the output table stays in whatever state the work method reached.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As ESRI.ArcGIS.esriSystem.IArray, ByVal trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, ByVal envMgr As ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager, ByVal message As ESRI.ArcGIS.Geodatabase.IGPMessages)
        Try
            '0--Input SHRU Table
            '1--Percent Field
            '2--Reduction Field
            '3--Output SHRU Table
            '4--Output Group Table
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            ' Repeats the manager lookup of ParameterInfo so m_configNodeName and m_ahProjName
            ' match the current map before the layers are resolved.
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim debug As Integer = ApConfigBasic.ProgDebugLevel

            Dim vars As ApLayers
            Dim aLayer As ApLayer
            Dim gpParam As IGPParameter
            Dim pcode As IGPValue
            Dim layerList As New System.Collections.Hashtable

            vars = New ApLayers
            '0--Input SHRU Table
            '1--Percent Field
            '2--Reduction Field
            '3--Output SHRU Table
            '4--Output Group Table
            gpParam = paramvalues.Element(m_hruIndex)
            pcode = m_gpUtilities.UnpackGPValue(gpParam)
            ' The tag names SHRUTable and SHRUModTable are the keys MaxAreaReductionWk later
            ' passes to GetApLayerByTagName, and layerList maps the same keys to the chosen GP
            ' values.
            aLayer = vars.Create("SHRUTable", True)
            Call vars.Add(aLayer, aLayer.TagName)
            layerList.Add(aLayer.TagName, pcode)

            gpParam = paramvalues.Element(m_hruModIndex)
            pcode = m_gpUtilities.UnpackGPValue(gpParam)
            aLayer = vars.Create("SHRUModTable", False)
            Call vars.Add(aLayer, aLayer.TagName)
            layerList.Add(aLayer.TagName, pcode)

            '2--Reduction Field
            Dim reductionField As String
            gpParam = paramvalues.Element(m_hruReduFieldIndex)
            pcode = m_gpUtilities.UnpackGPValue(gpParam)
            ' Field parameters are passed on as text, the field name later used in FindField and
            ' in SQL where clauses.
            reductionField = pcode.GetAsText

            '1--Percent Field
            Dim pctSubField As String
            gpParam = paramvalues.Element(m_pctSubFieldIndex)
            pcode = m_gpUtilities.UnpackGPValue(gpParam)
            pctSubField = pcode.GetAsText

            '5--Group Field
            Dim groupField As String
            gpParam = paramvalues.Element(m_hruGroupFieldIndex)
            pcode = m_gpUtilities.UnpackGPValue(gpParam)
            ' An unset group value becomes an empty string, which the work method reads as no
            ' grouping.
            If pcode Is Nothing Then
                groupField = ""
            Else
                groupField = pcode.GetAsText
            End If

            Dim aGPMessage As String
            ' Resolves the tagged layers against the chosen values; a non-empty aGPMessage stops
            ' the tool before any table is copied.
            Dim pAoInit As ApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, vars, layerList, aGPMessage)
            If aGPMessage <> "" Then
                Call message.AddError(2, aGPMessage)
                Exit Sub
            End If

            ' The returned string is ignored; only the ByRef aGPMessage, still empty here, tells
            ' whether the work failed or was cancelled.
            Call MaxAreaReductionWk(m_apProgMgr, pAoInit, reductionField, pctSubField, groupField, ApConfigBasic.ProgDebugLevel, trackcancel, message, aGPMessage)

            If aGPMessage <> "" Then
                Call message.AddError(2, aGPMessage)
            End If

        Catch ex As Exception
            Call ApConfig.Write2Log(ex.ToString, False)
            Call message.AddError(2, ex.ToString)
        End Try


    End Sub


    ''' <summary>
    ''' The members ending in 1 implement IGPFunction2, and each forwards to the like-named public
    ''' member.
    ''' </summary>
    Function GetRenderer1(ByVal pParam As ESRI.ArcGIS.Geoprocessing.IGPParameter) As Object Implements ESRI.ArcGIS.Geoprocessing.IGPFunction2.GetRenderer
        Return Nothing
    End Function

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

#End Region

#End Region

    ''' <summary>
    ''' Returns Nothing and leaves exMessage untouched on success; on a geoprocessing error, a
    ''' cancel or an exception it sets exMessage and returns the same text. Maxima are measured on
    ''' the input table, while rows are deleted and updated only in the output copy, so both must
    ''' hold the same rows when the second phase starts.
    ''' </summary>
    Public Function MaxAreaReductionWk(ByVal apProgMgr As ApProgworkMgr, ByVal apLayers As ApLayers, ByVal reductionField As String, ByVal pctSubField As String, ByVal groupField As String, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim aGPUtil As IGPUtilities2 = New GPUtilitiesClass
        Dim shruTable As ITable
        Dim shruDataset As IDataset
        Dim shruTableField As Long
        Dim shruReduField As Long
        Dim redeuctionFieldDouble As Boolean
        Dim shruGroFiProj As Long
        Dim shruGroupFieldDouble As Boolean


        Dim shruMODTable As ITable
        Dim shruMODDataset As IDataset

        Dim pCursor As ICursor = Nothing
        Dim pFeatureCursor As ICursor = Nothing
        Dim shruFeature As IRow

        Try
            'Read data for SHRU Table
            Dim ra As ApLayer = apLayers.GetApLayerByTagName("SHRUTable")
            shruTable = ra.pTable
            shruDataset = shruTable

            'Get field index
            ra.Fields.UpdateFieldsIndex(shruTable)
            ' This index is taken from the input table but later used to read rows of the output
            ' copy, so the percent field must sit at the same position in both.
            shruTableField = shruTable.FindField(pctSubField) 'index of HRU_Field
            shruReduField = shruTable.FindField(reductionField) 'SBRegion_Name
            'check if the field holds text
            If shruTable.Fields.Field(shruReduField).Type = esriFieldType.esriFieldTypeString Then
                redeuctionFieldDouble = True
            End If
            ' A group field is looked up only when one was given, and shruGroupFieldDouble follows
            ' the same string-field rule.
            If groupField <> "" Then
                shruGroFiProj = shruTable.FindField(groupField)
                If shruTable.Fields.Field(shruGroFiProj).Type = esriFieldType.esriFieldTypeString Then
                    shruGroupFieldDouble = True
                End If

            End If


            Dim rb As ApLayer = apLayers.GetApLayerByTagName("SHRUModTable")
            shruMODTable = rb.pTable
            shruMODDataset = shruMODTable

            Dim gp As Geoprocessor = New Geoprocessor
            Dim parameters As IVariantArray = New VarArrayClass
            ' CopyRows writes the whole input table to the output path; each path is the workspace
            ' path joined to the browse name with a backslash.
            parameters.Add(shruDataset.Workspace.PathName & "\" & shruDataset.BrowseName)
            parameters.Add(shruMODDataset.Workspace.PathName & "\" & shruMODDataset.BrowseName)
            Dim gpResult As IGeoProcessorResult = gp.Execute("CopyRows_management", parameters, trackcancel)

            ' An error-level result stops the work with the collected tool messages; warnings are
            ' let through.
            If gpResult.MaxSeverity >= esriGPMessageSeverity.esriGPMessageSeverityError Then
                exMessage = GDBHelper.ReturnGPMessages(gpResult)
                Return exMessage
            End If

            ' The output table is reopened by path after CopyRows so the handle refers to the
            ' newly written table.
            shruMODTable = aGPUtil.OpenTableFromString(shruMODDataset.Workspace.PathName & "\" & shruMODDataset.BrowseName)

            ' The first two hashes hold distinct field values as text; reductionByGroupHash maps
            ' each where clause that selects at least one input row to the largest percent among
            ' those rows.
            Dim reudctionValueHash As New System.Collections.Hashtable
            Dim groupValueHash As New System.Collections.Hashtable
            Dim reductionByGroupHash As New System.Collections.Hashtable

            Dim statRudFields As IDataStatistics
            pCursor = shruTable.Search(Nothing, False)
            statRudFields = New DataStatisticsClass
            statRudFields.Field = reductionField
            statRudFields.Cursor = pCursor
            Dim enumspdat1 As System.Collections.IEnumerator = statRudFields.UniqueValues
            While enumspdat1.MoveNext
                ' Null reduction values are skipped, so rows with a null reduction value match no
                ' clause and stay unchanged in the copy.
                If Not IsDBNull(enumspdat1.Current) Then
                    Dim ReduFieldValue As String = enumspdat1.Current.ToString
                    reudctionValueHash.Add(ReduFieldValue, ReduFieldValue)
                End If
            End While
            If Not statRudFields Is Nothing Then
                Marshal.ReleaseComObject(statRudFields)
                statRudFields = Nothing
            End If

            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            ' Unique group values are collected the same way, only when a group field was given.
            If groupField <> "" Then
                pCursor = shruTable.Search(Nothing, False)
                statRudFields = New DataStatisticsClass
                statRudFields.Field = groupField
                statRudFields.Cursor = pCursor

                Dim enumspdat2 As System.Collections.IEnumerator = statRudFields.UniqueValues
                While enumspdat2.MoveNext
                    If Not IsDBNull(enumspdat2.Current) Then
                        Dim GroupFieldValue As String = enumspdat2.Current.ToString
                        groupValueHash.Add(GroupFieldValue, GroupFieldValue)
                    End If
                End While
            End If

            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If Not statRudFields Is Nothing Then
                Marshal.ReleaseComObject(statRudFields)
                statRudFields = Nothing
            End If

            Dim q1, q2 As IQueryFilter
            Dim whereClause1, whereClause2, whereClause3 As String
            Dim maxValue As Double


            'start core
            Dim tableCount As Long = shruTable.RowCount(Nothing)
            Dim reductionCount As Long = 0

            Dim sp As IStepProgressor = Nothing

            ' The cast throws when trackcancel does not support IStepProgressor; the exception is
            ' swallowed and progress display is skipped.
            Try
                If Not trackcancel Is Nothing Then
                    sp = CType(trackcancel, IStepProgressor)
                End If
            Catch ex As Exception

            End Try

            ' Phase one advances the progressor once per distinct reduction value.
            If Not sp Is Nothing Then
                sp.MinRange = 0
                sp.MaxRange = reudctionValueHash.Count
                sp.StepValue = 1
                sp.Message = "Identifying maximum area.."
                sp.Position = 0
                sp.Show()
            End If

            messages.AddMessage("Identifying maximum area..")

            ' Phase one: for each reduction value, and for each group value when grouping, find
            ' the largest percent among the matching input rows; a cancel ends the work with a
            ' message.
            For Each reduFieldValue In reudctionValueHash.Keys
                whereClause1 = ""
                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If

                End If

                ' A string value is quoted with inner quotes doubled, so value a'b on field REG
                ' gives REG = 'a''b'; a numeric value 7 gives REG = 7.
                If redeuctionFieldDouble Then
                    whereClause1 = reductionField & " = " & "'" & Replace(CStr(reduFieldValue), "'", "''") & "'"
                Else
                    whereClause1 = reductionField & " = " & reduFieldValue
                End If

                If groupField <> "" Then
                    For Each groupFieldValue In groupValueHash.Keys
                        If Not IsDBNull(groupFieldValue) Then
                            whereClause2 = ""
                            whereClause3 = ""
                            If shruGroupFieldDouble Then
                                whereClause2 = groupField & " = " & "'" & Replace(CStr(groupFieldValue), "'", "''") & "'"
                            Else
                                whereClause2 = groupField & " = " & groupFieldValue
                            End If

                            ' A combined clause reads like REG = 7 AND GRP = 'x'; this exact text
                            ' becomes the hash key and later the query on the output copy.
                            whereClause3 = whereClause1 & " AND " & whereClause2

                            q1 = New QueryFilterClass
                            q1.WhereClause = whereClause3
                            ' Only combinations present in the input get an entry, so Statistics
                            ' never runs on an empty selection and phase two never visits an empty
                            ' pair.
                            If shruTable.RowCount(q1) > 0 Then
                                pCursor = shruTable.Search(q1, False)

                                statRudFields = New DataStatisticsClass
                                statRudFields.Field = pctSubField
                                statRudFields.Cursor = pCursor
                                ' Statistics scans the cursor and returns the maximum percent over
                                ' the selected rows.
                                maxValue = statRudFields.Statistics.Maximum

                                reductionByGroupHash.Add(whereClause3, maxValue)
                                If Not pCursor Is Nothing Then
                                    Marshal.ReleaseComObject(pCursor)
                                    pCursor = Nothing
                                End If
                            End If
                        End If
                    Next
                Else
                    ' Without grouping, the reduction clause alone is the key.
                    whereClause3 = whereClause1
                    q1 = New QueryFilterClass
                    q1.WhereClause = whereClause3

                    If shruTable.RowCount(q1) > 0 Then
                        pCursor = shruTable.Search(q1, False)

                        statRudFields = New DataStatisticsClass
                        statRudFields.Field = pctSubField
                        statRudFields.Cursor = pCursor
                        maxValue = statRudFields.Statistics.Maximum

                        reductionByGroupHash.Add(whereClause3, maxValue)
                    End If
                End If

                If Not sp Is Nothing Then
                    sp.Step()
                End If
                ' Releases the cursor of the ungrouped branch; in the grouped branch it was
                ' already released and set to Nothing inside the inner loop.
                If Not pCursor Is Nothing Then
                    Marshal.ReleaseComObject(pCursor)
                    pCursor = Nothing
                End If

            Next

            If Not sp Is Nothing Then
                sp.Hide()
            End If

            ' Phase two advances once per stored clause, which can exceed the number of reduction
            ' values when grouping.
            If Not sp Is Nothing Then
                sp.MinRange = 0
                sp.MaxRange = reductionByGroupHash.Count
                sp.StepValue = 1
                sp.Message = "Reducing by maximum area.."
                sp.Position = 0
                sp.Show()
            End If

            messages.AddMessage("Reducing by maximum area..")

            ' Phase two: for each clause, delete the rows of the output copy below the stored
            ' maximum and add their total percent evenly to the rows that remain.
            For Each pctGroupKey As String In reductionByGroupHash.Keys

                If Not trackcancel Is Nothing Then
                    If Not trackcancel.Continue Then
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If

                End If

                Dim pctReductionSum As Double = CType(reductionByGroupHash(pctGroupKey), Double)
                If pctGroupKey <> "" Then
                    ' Deletes happen inside an edit session on the output table, which
                    ' CleanupEditSession closes before the field calculation runs on that table.
                    aGPUtil.SetupEditSession(shruMODTable)

                    Dim pctReduFieldSum As Double = 0
                    ' The counters restart for each clause so the share is computed per selection.
                    reductionCount = 0
                    tableCount = 0

                    q2 = New QueryFilterClass
                    q2.WhereClause = pctGroupKey
                    ' The stored clause is run against the output copy, which holds the same rows
                    ' as the input the maximum came from.
                    pFeatureCursor = shruMODTable.Search(q2, False)
                    shruFeature = pFeatureCursor.NextRow

                    While Not shruFeature Is Nothing
                        Dim pctSubValue = shruFeature.Value(shruTableField)

                        If Not IsDBNull(pctSubValue) Then
                            ' Every row with a share is counted, including the rows about to be
                            ' deleted. Subtracting reductionCount then leaves the number of
                            ' surviving rows with a share.
                            tableCount += 1
                            ' Both sides are rounded to 8 decimals so values equal to the maximum
                            ' at that precision survive; with maximum 40 and shares 40, 40 and 20,
                            ' only the 20 row is deleted and both tied rows are kept.
                            If Math.Round(pctSubValue, 8) < Math.Round(pctReductionSum, 8) Then
                                shruFeature.Delete()
                                pctReduFieldSum += pctSubValue
                                reductionCount += 1
                            End If

                        End If
                        shruFeature = pFeatureCursor.NextRow
                    End While
                    If Not pFeatureCursor Is Nothing Then
                        Marshal.ReleaseComObject(pFeatureCursor)
                        pFeatureCursor = Nothing
                    End If

                    aGPUtil.CleanupEditSession(False)
                    parameters = New VarArrayClass
                    parameters.Add(shruMODDataset.Workspace.PathName & "\" & shruMODDataset.BrowseName)
                    ' Every clause uses the same view name, the browse name with _VIEW appended,
                    ' so the view must be deleted before the next MakeTableView.
                    parameters.Add(shruMODDataset.BrowseName & "_VIEW")
                    parameters.Add(pctGroupKey)
                    gpResult = gp.Execute("MakeTableView_management", parameters, trackcancel)

                    If gpResult.MaxSeverity >= esriGPMessageSeverity.esriGPMessageSeverityError Then
                        exMessage = GDBHelper.ReturnGPMessages(gpResult)
                        Return exMessage
                    End If

                    parameters = New VarArrayClass
                    parameters.Add(shruMODDataset.BrowseName & "_VIEW")
                    parameters.Add(pctSubField)
                    ' Adds deleted sum over surviving count, formatted with the invariant culture
                    ' so the decimal point is a period: shares 50, 30, 20 give 50 / (3 - 2) and
                    ' the survivor becomes 100; shares 40, 40, 20 give 20 / 2 = 10, ending at 50
                    ' and 50.
                    parameters.Add("[" & pctSubField & "] + " & (pctReduFieldSum / (tableCount - reductionCount)).ToString(System.Globalization.CultureInfo.InvariantCulture))
                    gpResult = gp.Execute("CalculateField_management", parameters, trackcancel)

                    parameters = New VarArrayClass
                    parameters.Add(shruMODDataset.BrowseName & "_VIEW")
                    ' The view is deleted before the CalculateField result is checked, so an error
                    ' still frees the view name; the Delete result itself is not checked.
                    gp.Execute("Delete_management", parameters, trackcancel)

                    If gpResult.MaxSeverity >= esriGPMessageSeverity.esriGPMessageSeverityError Then
                        exMessage = GDBHelper.ReturnGPMessages(gpResult)
                        Return exMessage
                    End If

                End If
                If Not sp Is Nothing Then
                    sp.Step()
                End If
            Next
            If Not sp Is Nothing Then
                sp.Hide()
            End If

        Catch ex As Exception
            ' Any exception ends the work with its full text in exMessage; rows already changed in
            ' the output copy are not restored by this method.
            exMessage = ex.ToString()
            Return exMessage
        Finally
            ' Releases whichever cursor an early return or exception left open.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If Not pFeatureCursor Is Nothing Then
                Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
        End Try
    End Function
End Class
