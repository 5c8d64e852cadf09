' Defines a geoprocessing tool that copies an SHRU table, deletes rows from the copy whose summed
' percentage value falls below a minimum taken from a reduction table, and then spreads the
' removed percentage evenly over the rows that remain. ParameterInfo builds the seven tool
' parameters and records each one's position in the index fields. Validate, UpdateMessages and
' Execute read parameter values back by those positions, so the order of the Add calls and the
' stored indices must stay in step. Execute resolves the three tables through the ApProgworkMgr
' configuration, reads the field names and hands everything to PctAreaUReductionWk, which does the
' copy, the two passes over the data and the final field calculation. The worker returns errors as
' message text instead of throwing, and Execute turns any non-empty text into a geoprocessing
' error.
Imports System.Runtime.InteropServices
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile

''' <summary>
''' Implements IGPFunction2 so the geoprocessing framework can list, validate and run the tool.
''' </summary>
Public Class GPPctAreaReduction
    Implements IGPFunction2
    ''' <summary>
    ''' Created on the first ParameterInfo call. Validate and Execute both use it without creating
    ''' it themselves.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Holds the parameter definitions from ParameterInfo until the first UpdateMessages call
    ''' replaces them with the values array being validated. Later Validate calls pass that array to
    ''' InternalValidate.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "PctAreaReduction_archydro.xml"
    Private m_helpContextID As Long = 60090003
    Private m_ahdName As String
    Private m_ahProjName As String
    ''' <summary>
    ''' Program manager found in the current map, or a fresh one loaded from ArcHydroTools.xml when
    ''' the map has none. ParameterInfo and Execute both reassign it.
    ''' </summary>
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap, but only filled when the fallback path loads the XML, so the
    ''' first lookup runs with it unset.
    ''' </summary>
    Private m_configNodeName As String

    ''' <summary>
    ''' Positions of each parameter in the array ParameterInfo returns, assigned as the parameters
    ''' are added. Execute and UpdateMessages index paramvalues with these, so they hold their
    ''' intended values only after ParameterInfo has run.
    ''' </summary>
    Dim m_hruReduTableIndex As Integer
    Dim m_hruIndex As Integer
    Dim m_hruModIndex As Integer

    ''' <summary>
    ''' pct_field is chosen from the SHRU table; the minimum percent, reduction and group fields are
    ''' chosen from the reduction table.
    ''' </summary>
    Dim m_pctSubFieldIndex As Integer
    Dim m_hruReduPctFieldIndex As Integer
    Dim m_hruReduFieldIndex As Integer
    Dim m_hruGroupFieldIndex As Integer

    Public ReadOnly Property Name() As String Implements IGPFunction2.Name
        Get
            Return "PctAreaReduction"
        End Get
    End Property

    Public ReadOnly Property DisplayName() As String Implements IGPFunction2.DisplayName
        Get
            Return "Percentage Area Reduction"
        End Get
    End Property

    ''' <summary>
    ''' Resolves the function name through the tool's factory using the same string as Name, so the
    ''' factory must know the function under exactly that name.
    ''' </summary>
    Public ReadOnly Property FullName() As IName Implements IGPFunction2.FullName
        Get
            Dim factoryName As String = "PctAreaReduction"
            Dim factory As IGPFunctionFactory
            factory = New GPFunctionFactoryGeoCEAP
            Return factory.GetFunctionName(factoryName)
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext() As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile() As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID() As UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo() As IArray Implements IGPFunction2.ParameterInfo
        Get
            ' Builds a new parameter array on every call. When any step throws, the error is
            ' logged and the getter returns Nothing.
            Try
                If m_gpUtilities Is Nothing Then
                    m_gpUtilities = New GPUtilities
                End If

                ' Reuses the program manager attached to the current map and takes the project
                ' name from its map element. Without one, a new manager loads ArcHydroTools.xml
                ' from the application folder and the project name keeps its previous value.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                Dim pGpParameters As IArray = New Array
                Dim pGPParam As IGPParameterEdit3
                Dim pApLayer As ApLayer
                Dim pDomain As IGPDomain
                Dim reuslt As String
                Dim pParamOUTPUT As IGPParameterEdit3

                ''1 shru table
                pGPParam = New GPParameter
                pParamOUTPUT = New GPParameter
                ' The SHRU table parameter is built from the configured SHRUTable layer for the
                ' current project.
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SHRUTable", reuslt, True, ApLayer.ApLayerType.ATTRIBUTETABLE, esriGeometryType.esriGeometryPoint, Nothing, Nothing, Nothing)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_shru_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pGpParameters.Add(pGPParam)
                m_hruIndex = 0

                ''2 pct_field
                pDomain = ApConfigGP.ReturnNumericFieldDomain(0)
                pGPParam = ApConfigGP.GetGPParameterField(pDomain, "", "pct_field", "Percent Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pGPParam.AddDependency("in_shru_table")
                pGpParameters.Add(pGPParam)
                m_pctSubFieldIndex = 1

                ''3 shru_redution_table
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SHRUReduTable", reuslt, True, ApLayer.ApLayerType.ATTRIBUTETABLE, esriGeometryType.esriGeometryPoint, Nothing, Nothing, Nothing)
                pGPParam = ApConfigGP.GetGPParameterFromApLayer("", pApLayer, "in_shru_reduction_table", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pGpParameters.Add(pGPParam)
                m_hruReduTableIndex = 2

                ''4 min_pct_field
                pGPParam = ApConfigGP.GetGPParameterField(pDomain, "", "minimum_pct_field", "Minimum Percent Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pGPParam.AddDependency("in_shru_reduction_table")
                pGpParameters.Add(pGPParam)
                m_hruReduPctFieldIndex = 3


                '5 redution_field
                pGPParam = ApConfigGP.GetGPParameterField(Nothing, "", "redcution_field", "Reduction Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeRequired)
                pGPParam.AddDependency("in_shru_reduction_table")
                pGpParameters.Add(pGPParam)
                m_hruReduFieldIndex = 4

                '6 shru_modifiled table
                pApLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SHRUModTable", reuslt, True, ApLayer.ApLayerType.ATTRIBUTETABLE, esriGeometryType.esriGeometryPoint, Nothing, Nothing, Nothing)
                ' Only the output parameter gets reuslt as its first argument; the input
                ' parameters pass an empty string.
                pParamOUTPUT = ApConfigGP.GetGPParameterFromApLayer(reuslt, pApLayer, "out_modified_shru_table", esriGPParameterDirection.esriGPParameterDirectionOutput, esriGPParameterType.esriGPParameterTypeRequired, 0)
                pGpParameters.Add(pParamOUTPUT)
                m_hruModIndex = 5

                ' 7 groupfield
                pGPParam = ApConfigGP.GetGPParameterField(Nothing, "", "group_field", "Group Field", esriGPParameterDirection.esriGPParameterDirectionInput, esriGPParameterType.esriGPParameterTypeOptional)
                pGPParam.AddDependency("in_shru_reduction_table")
                pGpParameters.Add(pGPParam)
                m_hruGroupFieldIndex = 6

                Return pGpParameters
            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Runs on both the success and failure paths, forcing a collection and waiting for
                ' finalizers before the getter returns.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Lazily builds the parameter definitions, lets the framework's InternalValidate check the
    ''' values, then lets UpdateMessages adjust the messages. Any exception becomes a single error
    ''' message instead of propagating.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try
            If m_parameters Is Nothing Then
                m_parameters = Me.ParameterInfo
            End If

            If updateValues Then
                UpdateParameters(paramvalues, envMgr)
            End If

            Dim messages As IGPMessages
            messages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            UpdateMessages(paramvalues, envMgr, messages)

            Return messages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters
        '' update parameter logic in wk function
    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            m_parameters = paramvalues

            Dim pParam As IGPParameter
            ' Marks an empty group field as optional instead of leaving the framework's message in
            ' place. This relies on m_hruGroupFieldIndex having been set by ParameterInfo.
            pParam = paramvalues.Element(m_hruGroupFieldIndex)
            If m_gpUtilities.UnpackGPValue(pParam).IsEmpty Then
                Messages.ReplaceMessage(m_hruGroupFieldIndex, "Optional")
            End If

            If Messages.IsError Then
                Return
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try

    End Sub

    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages) Implements IGPFunction2.Execute
        Try
            '' update progman with project  name
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If
            Dim progDebugLevel As Integer = ApConfigBasic.ProgDebugLevel

            Dim gpParams As New Hashtable
            Dim pApLayers As New ApLayers
            Dim pApLayer As ApLayer
            Dim pGpParam As IGPParameter
            Dim pGPValue As IGPValue
            Dim reduPctField As String
            Dim pctSubField As String
            Dim minPctField As String
            Dim groupField As String

            Dim exMessage As String

            '' 1 shru table
            pGpParam = paramvalues.Element(m_hruIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGpParam)
            pApLayer = pApLayers.Create("SHRUTable", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            gpParams.Add(pApLayer.TagName, pGPValue)

            '' 2 shru reduction table
            pGpParam = paramvalues.Element(m_hruReduTableIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGpParam)
            pApLayer = pApLayers.Create("SHRUReduTable", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            gpParams.Add(pApLayer.TagName, pGPValue)

            '' 3 shru modified table
            pGpParam = paramvalues.Element(m_hruModIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGpParam)
            ' The modified table is created with False, where the two input tables use True.
            pApLayer = pApLayers.Create("SHRUModTable", False)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            gpParams.Add(pApLayer.TagName, pGPValue)

            '' 4 redution_field
            pGpParam = paramvalues.Element(m_hruReduFieldIndex)
            ' Field parameters are read as plain text names and are not checked here. The worker
            ' checks the reduction and group fields against the SHRU table.
            reduPctField = m_gpUtilities.UnpackGPValue(pGpParam).GetAsText

            '' 5  pct_field
            pGpParam = paramvalues.Element(m_pctSubFieldIndex)
            pctSubField = m_gpUtilities.UnpackGPValue(pGpParam).GetAsText

            '' 6  min_pct_field
            pGpParam = paramvalues.Element(m_hruReduPctFieldIndex)
            minPctField = m_gpUtilities.UnpackGPValue(pGpParam).GetAsText

            '' 7 groupField
            pGpParam = paramvalues.Element(m_hruGroupFieldIndex)
            pGPValue = m_gpUtilities.UnpackGPValue(pGpParam)
            ' A Nothing value becomes an empty string, which the worker treats as no grouping.
            If pGPValue Is Nothing Then
                groupField = ""
            Else
                groupField = pGPValue.GetAsText
            End If
            ' Resolves each tag to its table. A non-empty exMessage means resolution failed, and
            ' the tool stops before any data is touched.
            pApLayers = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, pApLayers, gpParams, exMessage, Nothing, "", False)
            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Return
            End If

            ''do wk here
            PctAreaUReductionWk(m_apProgMgr, pApLayers, reduPctField, pctSubField, minPctField, groupField, ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)

            ''output Validation message  
            If exMessage <> "" Then
                ' Any text the worker left in exMessage, including a cancellation notice, becomes
                ' a severity-2 error. This is the only place worker failures become tool errors.
                message.AddError(2, exMessage)
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The members ending in 1 carry no Implements clause and forward to the interface members,
    ''' giving the same behaviour under a second set of names.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1() As IArray
        Get
            Return ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1() As UID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1() As String
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, ByVal envMgr As IGPEnvironmentManager, ByVal message As IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1() As IName
        Get
            Return FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1() As Integer
        Get
            Return HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1() As String
        Get
            Return HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Return IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1() As String
        Get
            Return MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1() As String
        Get
            Return Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function

    ''' <summary>
    ''' Copies the SHRU table to the modified table. For each distinct combination of reduction
    ''' value and group value in the reduction table, it sums pctSubField over the matching SHRU
    ''' rows and deletes those rows from the copy when the sum is below the threshold. The removed
    ''' total is then added back in equal shares to every remaining row. On success it returns
    ''' Nothing and leaves exMessage unchanged.
    ''' </summary>
    Public Function PctAreaUReductionWk(ByVal apProgMgr As ApProgworkMgr, ByVal apLayers As ApLayers, ByVal reductionField As String, _
                                        ByVal pctSubField As String, ByVal minPctField As String, ByVal groupField As String, _
                                        ByVal debug As Integer, ByRef trackcancel As ITrackCancel, _
                                        ByRef messages As IGPMessages, ByRef exMessage As String) As String

        Dim pGPUtils As IGPUtilities2 = New GPUtilities
        Dim pShruCusr As ICursor = Nothing
        Dim pReduCusr As ICursor
        Dim pCursShru As ICursor
        Try
            '''shru_table
            Dim pShruLayer As ApLayer = apLayers.GetApLayerByTagName("SHRUTable")
            Dim pShruTable As ITable = pShruLayer.pTable
            Dim pShruDs As IDataset = pShruTable
            ' Refreshes the layer's stored field indexes against the opened table before any
            ' fields are looked up.
            pShruLayer.Fields.UpdateFieldsIndex(pShruTable)

            ' The reduction field is chosen from the reduction table but also used in where
            ' clauses against the SHRU table, so it must exist in both.
            If pShruTable.FindField(reductionField) = -1 Then
                exMessage = reductionField & " field not found in " & pShruLayer.Name
                Return exMessage
            End If
            If groupField <> "" Then
                If pShruTable.FindField(groupField) = -1 Then
                    exMessage = groupField & " field not found in " & pShruLayer.Name
                    Return exMessage
                End If
            End If

            '''redution table
            Dim pctSubIndex As Long = pShruTable.FindField(pctSubField)
            Dim pReduLayer As ApLayer = apLayers.GetApLayerByTagName("SHRUReduTable")
            Dim pReduTable As ITable = pReduLayer.pTable
            Dim pReduDs As IDataset = pReduTable
            Dim reductionIndex As Long = pReduTable.FindField(reductionField)
            ' In the where clauses below, values of string fields are single-quoted with embedded
            ' quotes doubled; values of other types are concatenated as they are.
            Dim reductionAsString As Boolean = False
            If pReduTable.Fields.Field(reductionIndex).Type = esriFieldType.esriFieldTypeString Then
                reductionAsString = True
            End If

            Dim groupFieldIndex As Long
            Dim groupFieldAsString As Boolean = False
            If groupField <> "" Then
                groupFieldIndex = pReduTable.FindField(groupField)
                If pReduTable.Fields.Field(groupFieldIndex).Type = esriFieldType.esriFieldTypeString Then
                    groupFieldAsString = True
                End If
            End If

            Dim minPctIndex As Long = pReduTable.FindField(minPctField)


            '''modified table
            Dim pModLayer As ApLayer = apLayers.GetApLayerByTagName("SHRUModTable")
            Dim pModTable As ITable = pModLayer.pTable
            Dim pModDs As IDataset = pModTable
            Dim fields As IVariantArray
            Dim gp As New GeoProcessor
            Dim result As IGeoProcessorResult

            fields = New VarArray
            fields.Add(pShruDs.Workspace.PathName & "\" & pShruDs.BrowseName)
            fields.Add(pModDs.Workspace.PathName & "\" & pModDs.BrowseName)
            ' CopyRows writes the whole SHRU table to the modified table's path, built from each
            ' dataset's workspace path and browse name. Every later deletion and the final
            ' calculation act on this copy, while the sums are taken from the original SHRU table.
            result = gp.Execute("CopyRows_management", fields, trackcancel)

            ' A maximum severity of 2 or more means the tool failed, and its messages are returned
            ' as the error text.
            If result.MaxSeverity >= 2 Then
                exMessage = GDBHelper.ReturnGPMessages(result)
                Return exMessage
            End If

            ' Reopens the modified table from its path so the handle refers to the table CopyRows
            ' just wrote.
            pModTable = pGPUtils.OpenTableFromString(pModDs.Workspace.PathName & "\" & pModDs.BrowseName)
            pReduCusr = pReduTable.Search(Nothing, False)
            Dim pReduRow As IRow = pReduCusr.NextRow

            Dim pQF As IQueryFilter
            Dim reduValue As Object
            Dim subValue As Object
            Dim minPctValue As Object
            Dim groupValue As Object
            Dim wClause As String
            Dim groupWClause As String
            Dim subfieldSumDouble As Double
            Dim pctToAdd As Double

            ' Row count of the original table, which the copy starts with. Minus removedCount, it
            ' gives the number of rows that share pctToAdd.
            Dim fidArea As Long = pShruTable.RowCount(Nothing)
            pctToAdd = 0
            Dim removedCount As Int64 = 0
            ' reductionTable maps each where clause to its threshold. subfieldTable caches the
            ' pctSubField sum of each group clause so that each group is summed only once.
            Dim reductionTable As New Hashtable
            Dim subfieldTable As New Hashtable
            Dim totalValue As Double
            ' First pass: builds one where clause per reduction row, keeping the smallest
            ' threshold when several rows produce the same clause.
            While Not pReduRow Is Nothing
                If Not trackcancel Is Nothing Then
                    If trackcancel.Continue = False Then
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If

                reduValue = Nothing
                groupValue = Nothing
                minPctValue = Nothing
                totalValue = 0
                wClause = ""
                pQF = New QueryFilter

                reduValue = pReduRow.Value(reductionIndex)
                minPctValue = pReduRow.Value(minPctIndex)

                ' Rows with a null reduction value or a null minimum leave wClause empty, so
                ' nothing is stored for them.
                If Not IsDBNull(reduValue) And Not IsDBNull(minPctValue) Then
                    If reductionAsString Then
                        wClause = reductionField & " = '" & Replace(CStr(reduValue), "'", "''") & "'"
                    Else
                        wClause = reductionField & " = " & reduValue
                    End If

                    ' With a group field, the clause is narrowed to the row's group and the
                    ' minimum is read as a percentage of that group's total. Without a group
                    ' field, or when the group value is null, the minimum is used unchanged as an
                    ' absolute threshold.
                    If groupField <> "" Then
                        groupValue = pReduRow.Value(groupFieldIndex)
                        If Not IsDBNull(groupValue) Then
                            If groupFieldAsString Then
                                wClause = wClause & " AND " & groupField & " = '" & Replace(CStr(groupValue), "'", "''") & "'"
                                groupWClause = groupField & " = '" & Replace(CStr(groupValue), "'", "''") & "'"
                            Else
                                wClause = wClause & " AND " & groupField & " = " & groupValue
                                groupWClause = groupField & " = " & groupValue
                            End If
                            ' The group sum comes from the cache when this group clause has been
                            ' seen before; otherwise DataStatistics sums pctSubField over the
                            ' group's SHRU rows and the result is stored.
                            If subfieldTable.ContainsKey(groupWClause) Then
                                subfieldSumDouble = subfieldTable.Item(groupWClause)
                            Else
                                Dim groupQf As IQueryFilter
                                Dim groupCusr As ICursor = Nothing
                                groupQf = New QueryFilter
                                groupQf.WhereClause = groupWClause
                                groupCusr = pShruTable.Search(groupQf, False)
                                Dim dataStatGroup As New DataStatistics
                                dataStatGroup.Field = pctSubField
                                dataStatGroup.Cursor = groupCusr
                                subfieldSumDouble = dataStatGroup.Statistics.Sum
                                subfieldTable.Add(groupWClause, subfieldSumDouble)
                                If Not groupCusr Is Nothing Then
                                    System.Runtime.InteropServices.Marshal.ReleaseComObject(groupCusr)
                                    groupCusr = Nothing
                                End If
                            End If
                            ' Converts the percentage into an amount of the group total. A group
                            ' summing to 40 with a minimum of 25 gives a threshold of 40 * 25 /
                            ' 100 = 10.
                            minPctValue = (subfieldSumDouble * minPctValue) / 100

                        End If

                    End If
                End If

                If wClause <> "" Then
                    ' Duplicate clauses keep the lower threshold: 10 then 6 for the same clause
                    ' leaves 6, while 10 then 12 leaves 10.
                    If reductionTable.ContainsKey(wClause) Then
                        totalValue = reductionTable.Item(wClause)
                        If minPctValue < totalValue Then
                            reductionTable.Remove(wClause)
                            reductionTable.Add(wClause, CDbl(minPctValue))
                        End If
                    Else
                        reductionTable.Add(wClause, CDbl(minPctValue))
                    End If
                End If
                pReduRow = pReduCusr.NextRow
            End While
            If Not pReduCusr Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pReduCusr)
                pReduCusr = Nothing
            End If
            Dim stepPro As IStepProgressor = Nothing
            ' The cancel tracker is also used as a step progressor when it implements
            ' IStepProgressor. A failed cast is swallowed and progress display is skipped.
            Try
                If Not trackcancel Is Nothing Then
                    stepPro = trackcancel
                End If
            Catch ex As Exception
            End Try

            'Check if the StepProgressor exists
            If Not stepPro Is Nothing Then
                stepPro.MinRange = 0
                ' One step per distinct clause.
                stepPro.MaxRange = reductionTable.Count
                stepPro.StepValue = 1
                stepPro.Message = "Reducing by percentage area.."

                stepPro.Position = 0
                stepPro.Show()
            End If

            messages.AddMessage("Reducing by percentage area..")
            ' Second pass: for each clause, sums pctSubField over the matching rows of the
            ' original SHRU table, skipping nulls, and removes those rows from the copy when the
            ' sum is below the threshold. For example, two matching rows of 3 and 4 sum to 7;
            ' against a threshold of 10 both are deleted, removedCount grows by 2 and pctToAdd by
            ' 7.
            For Each reKey As String In reductionTable.Keys
                If Not trackcancel Is Nothing Then
                    If trackcancel.Continue = False Then
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If
                wClause = reKey
                subfieldSumDouble = 0
                Dim pDeleteQf As IQueryFilter
                If wClause <> "" Then

                    ' Reuses the last QueryFilter created in the first pass. This line is reached
                    ' only when reductionTable has entries, so pQF is set by then.
                    pQF.WhereClause = wClause
                    pCursShru = pShruTable.Search(pQF, False)
                    Dim subRow As IRow = pCursShru.NextRow
                    While Not subRow Is Nothing
                        subValue = subRow.Value(pctSubIndex)
                        If Not IsDBNull(subValue) Then subfieldSumDouble = subfieldSumDouble + subValue

                        subRow = pCursShru.NextRow
                    End While
                    If Not pCursShru Is Nothing Then
                        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursShru)
                        pCursShru = Nothing
                    End If
                    minPctValue = reductionTable.Item(reKey)

                    If subfieldSumDouble < minPctValue Then
                        pDeleteQf = New QueryFilter
                        pDeleteQf.WhereClause = wClause

                        ' Counts the matching rows in the copy before they are deleted, using the
                        ' same clause as the delete filter.
                        removedCount = removedCount + pModTable.RowCount(pQF)
                        pctToAdd = pctToAdd + subfieldSumDouble
                        pModTable.DeleteSearchedRows(pDeleteQf)
                    End If
                End If
                If Not stepPro Is Nothing Then stepPro.Step()
            Next

            If Not stepPro Is Nothing Then stepPro.Hide()
            subfieldTable = Nothing
            reductionTable = Nothing

            fields = New VarArray
            fields.Add(pModDs.Workspace.PathName & "\" & pModDs.BrowseName)
            fields.Add(pctSubField)
            ' Spreads the removed total evenly. With 10 original rows, 2 removed and pctToAdd of
            ' 7, each of the 8 remaining rows gets 7 / 8 = 0.875 added; when nothing was removed,
            ' 0 is added. The invariant culture makes the number use a dot as the decimal
            ' separator in the bracketed field expression.
            fields.Add("[" & pctSubField & "] + " & (pctToAdd / (fidArea - removedCount)).ToString(System.Globalization.CultureInfo.InvariantCulture))

            result = gp.Execute("CalculateField_management", fields, trackcancel)

            If result.MaxSeverity >= 2 Then
                exMessage = GDBHelper.ReturnGPMessages(result)
                Return exMessage
            End If

        Catch ex As Exception
            ' Exceptions are returned as text rather than rethrown, so Execute reports them as a
            ' tool error.
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Releases any cursor still held when a return or an exception left a loop early. The
            ' normal paths set these to Nothing after releasing them.
            If Not pReduCusr Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pReduCusr)
                pReduCusr = Nothing
            End If
            If Not pCursShru Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursShru)
                pCursShru = Nothing
            End If

            If Not pShruCusr Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pShruCusr)
                pShruCusr = Nothing
            End If
        End Try

    End Function

End Class
