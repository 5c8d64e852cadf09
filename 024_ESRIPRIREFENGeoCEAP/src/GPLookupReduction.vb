' Defines a geoprocessing tool that copies an input table of rows carrying a category field and a
' percentage field into an output table, then applies a lookup table of from/to category pairs to
' that output. ParameterInfo builds eight parameters and records the position of each in index
' fields, which Validate, UpdateMessages and Execute later use to read values. Execute resolves
' the three tables through the Arc Hydro program manager and hands them, with the field names and
' the consolidate flag, to LookupReductionWk. For each distinct lookup pair, that method either
' adds the from rows' percentage to a to row and deletes them, relabels the from rows, or merges
' duplicate rows of one category into a single row.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApUniqueIDMgr


Public Class GPLookupReduction
    Implements IGPFunction2
    ''' <summary>
    ''' Created lazily in ParameterInfo and then used by Validate, UpdateMessages and Execute to
    ''' unpack parameter values.
    ''' </summary>
    Private m_gpUtilities As IGPUtilities2
    ''' <summary>
    ''' Filled from ParameterInfo on the first Validate call, then replaced in UpdateMessages by the
    ''' current parameter values, so later Validate calls pass those values to InternalValidate.
    ''' </summary>
    Private m_parameters As IArray
    Private m_metaDataFile As String = "LookupReduction_archydro.xml"
    ''' <summary>
    ''' Held as Long but returned through HelpContext, which converts it to Integer.
    ''' </summary>
    Private m_helpContextID As Long = 60090003
    Private m_ahdName As String
    Private m_ahProjName As String
    Private m_apProgMgr As ApProgworkMgr
    ''' <summary>
    ''' Passed to GetProgMgrInMap as the config node to look for; when no manager is found in the
    ''' map, it is overwritten with the node name that LoadXml returns.
    ''' </summary>
    Private m_configNodeName As String
    ''' <summary>
    ''' Each index field below is assigned only inside ParameterInfo and must equal the position at
    ''' which its parameter is added there, because Execute and UpdateMessages read parameter values
    ''' by these positions.
    ''' </summary>
    Private m_hruIndex As Integer
    Private m_hruReduFieldIndex As Integer
    Private m_hruReduTableIndex As Integer
    Private m_hruModIndex As Integer
    Private m_pctSubFieldIndex As Integer
    Private m_hruReduToFieldIndex As Integer
    Private m_hruGroupFieldIndex As Integer
    Private m_consolidateIndex As Integer

#Region "IGPFunctionName2"
    Public ReadOnly Property Name As String Implements IGPFunction2.Name
        Get
            Return "LookupReduction"
        End Get
    End Property

    Public ReadOnly Property DisplayName As String Implements IGPFunction2.DisplayName
        Get
            Return "Lookup Reduction"
        End Get
    End Property

    Public ReadOnly Property FullName As IName Implements IGPFunction2.FullName
        Get
            ' The name object comes from this tool's function factory, keyed by the same string
            ' that Name returns.
            Dim functionFactory As IGPFunctionFactory = New GPFunctionFactoryGeoCEAP
            Return functionFactory.GetFunctionName("LookupReduction")
        End Get
    End Property

    Public Function GetRenderer(ByVal pParam As IGPParameter) As Object Implements IGPFunction2.GetRenderer
        'no custom renderer
        Return Nothing
    End Function

    Public ReadOnly Property HelpContext As Integer Implements IGPFunction2.HelpContext
        Get
            Return m_helpContextID
        End Get
    End Property

    Public ReadOnly Property HelpFile As String Implements IGPFunction2.HelpFile
        Get
            Return "arc_hydro_toolbox.chm"
        End Get
    End Property

    Public Function IsLicensed() As Boolean Implements IGPFunction2.IsLicensed
        Return True
    End Function

    Public ReadOnly Property MetadataFile As String Implements IGPFunction2.MetadataFile
        Get
            Return m_metaDataFile
        End Get
    End Property

    Public ReadOnly Property DialogCLSID As UID Implements IGPFunction2.DialogCLSID
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ParameterInfo As IArray Implements IGPFunction2.ParameterInfo
        Get
            Dim [paramArray] As IArray
            Dim gpParam As IGPParameterEdit3
            Dim pngap2 As IGPParameterEdit3
            Dim outFGDBName As String
            Dim pLayer As ApLayer
            Dim fieldDomain As IGPDomain

            Try

                ' Created on first use here, since Validate reaches this property before it calls
                ' InternalValidate.
                If m_gpUtilities Is Nothing Then m_gpUtilities = New GPUtilitiesClass

                ' Looks for an Arc Hydro program manager already bound to the map; when one
                ' exists, the project name is taken from the map element, and when none exists, a
                ' new manager loads the configuration file from the application path instead.
                m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

                'check if there are Arc Hydro layers in the ArcMap application
                If m_apProgMgr Is Nothing Then
                    m_apProgMgr = New ApProgworkMgr
                    m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                    m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
                Else
                    m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
                End If

                [paramArray] = New esriSystem.Array

                ' Both parameter variables start as empty objects but are replaced by the helper
                ' results below before they are added.
                gpParam = New GPParameter
                pngap2 = New GPParameter

                'Add SHRUTable
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SHRUTable", _
                                                       outFGDBName, _
                                                       True, ApLayer.ApLayerType.ApTableType, _
                                                       esriGeometryType.esriGeometryPoint, _
                                                       ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                ' Parameter 0, the input table whose rows are copied to the output and whose
                ' percentages are summed during the reduction.
                gpParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, _
                                                              "in_shru_table", _
                                                              esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                              esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(gpParam)
                m_hruIndex = 0

                'Add Reduction Field
                gpParam = ApConfigGP.GetGPParameterField(Nothing, "", _
                                                      "redcution_field", _
                                                      "Reduction Field", _
                                                      esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                      esriGPParameterType.esriGPParameterTypeRequired)
                ' The dependency makes the field list come from the table chosen in in_shru_table.
                gpParam.AddDependency("in_shru_table")
                [paramArray].Add(gpParam)
                m_hruReduFieldIndex = 1

                'Add Percent Field
                fieldDomain = ApConfigGP.ReturnNumericFieldDomain(0)
                ' The numeric domain restricts this field to numeric types, which the summing in
                ' LookupReductionWk relies on when adding percentage values.
                gpParam = ApConfigGP.GetGPParameterField(fieldDomain, "", _
                                                      "pct_field", _
                                                      "Percent Field", _
                                                      esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                      esriGPParameterType.esriGPParameterTypeRequired)
                gpParam.AddDependency("in_shru_table")
                [paramArray].Add(gpParam)
                m_pctSubFieldIndex = 2

                'Add SHRUReducTable
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SHRUReduTable", _
                                                       outFGDBName, _
                                                       True, ApLayer.ApLayerType.ApTableType, _
                                                       esriGeometryType.esriGeometryPoint, _
                                                       ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                ' Parameter 3, the lookup table holding one from/to category pair per row, read
                ' row by row in LookupReductionWk.
                gpParam = ApConfigGP.GetGPParameterFromApLayer("", pLayer, _
                                                              "in_shru_reduction_table", _
                                                              esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                              esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(gpParam)
                m_hruReduTableIndex = 3

                'Add To Field
                gpParam = ApConfigGP.GetGPParameterField(fieldDomain, "", _
                                                      "to_field", _
                                                      "To Field", _
                                                      esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                      esriGPParameterType.esriGPParameterTypeRequired)
                gpParam.AddDependency("in_shru_reduction_table")
                [paramArray].Add(gpParam)
                m_hruReduToFieldIndex = 4

                'Add modified SHRUTable
                pLayer = ApConfigGP.GetApLayer(m_apProgMgr, m_configNodeName, m_ahProjName, "SHRUModTable", _
                                                      outFGDBName, _
                                                      True, ApLayer.ApLayerType.ApTableType, _
                                                      esriGeometryType.esriGeometryPoint, _
                                                      ApLayer.ApHas.ApNo, ApLayer.ApHas.ApNo, Nothing)
                ' Unlike the inputs, this parameter receives outFGDBName as its first argument and
                ' is an output; LookupReductionWk overwrites this table with a copy of the input
                ' table before reducing it.
                pngap2 = ApConfigGP.GetGPParameterFromApLayer(outFGDBName, pLayer, _
                                                             "out_modified_shru_table", _
                                                             esriGPParameterDirection.esriGPParameterDirectionOutput, _
                                                             esriGPParameterType.esriGPParameterTypeRequired, 0)
                [paramArray].Add(pngap2)
                m_hruModIndex = 5

                'Add Consolidate Variable
                fieldDomain = ApConfigGP.ReturnBooleanDomain("CONSOLIDATE_YES", "CONSOLIDATE_NO")
                ' Optional Boolean whose default is True; Execute also treats an empty value as
                ' True.
                gpParam = ApConfigGP.GetGPParameterBoolean(fieldDomain, True, _
                                                     "consolidate", _
                                                     "Consolidate", _
                                                     esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                     esriGPParameterType.esriGPParameterTypeOptional)
                [paramArray].Add(gpParam)
                m_consolidateIndex = 6

                'Add Group Field
                gpParam = ApConfigGP.GetGPParameterField(Nothing, "", _
                                                     "group_field", _
                                                     "Group Field", _
                                                     esriGPParameterDirection.esriGPParameterDirectionInput, _
                                                     esriGPParameterType.esriGPParameterTypeOptional)
                ' The group field is listed from the lookup table, yet LookupReductionWk also
                ' requires the same field name to exist in the input table.
                gpParam.AddDependency("in_shru_reduction_table")
                [paramArray].Add(gpParam)
                m_hruGroupFieldIndex = 7


                Return [paramArray]

            Catch ex As Exception
                ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            Finally
                ' Forcing a collection and waiting for finalizers after each build lets the COM
                ' wrappers created above be finalized before the caller continues.
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
            End Try
        End Get
    End Property
#End Region

#Region "IGPFunction" 'IGPFunction.Validate
    ''' <summary>
    ''' Runs in a fixed order: builds the parameter list if missing, applies UpdateParameters when
    ''' values may change, runs the framework's internal validation, then lets UpdateMessages adjust
    ''' the resulting messages.
    ''' </summary>
    Public Function Validate(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                             ByVal envMgr As IGPEnvironmentManager) As IGPMessages Implements IGPFunction2.Validate
        Try

            If m_parameters Is Nothing Then m_parameters = ParameterInfo

            If updateValues = True Then Call UpdateParameters(paramvalues, envMgr)

            Dim outputMessages As IGPMessages
            outputMessages = m_gpUtilities.InternalValidate(m_parameters, paramvalues, updateValues, True, envMgr)

            'Update messages
            Call UpdateMessages(paramvalues, envMgr, outputMessages)

            Return outputMessages

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            ' A failure returns a fresh message set holding only the exception message as an
            ' error, in place of the validation messages.
            Dim errMessages As IGPMessages = New GPMessagesClass
            errMessages.AddError(2, ex.Message)
            Return errMessages
        End Try
    End Function

    Public Sub UpdateParameters(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager) Implements IGPFunction2.UpdateParameters

    End Sub

    Public Sub UpdateMessages(ByVal paramvalues As IArray, ByVal pEnvMgr As IGPEnvironmentManager, _
                              ByVal Messages As IGPMessages) Implements IGPFunction2.UpdateMessages
        Try
            m_parameters = paramvalues

            Dim pGroup As IGPParameter
            ' Reads the group field by its stored index, so this depends on ParameterInfo having
            ' set the index fields first.
            pGroup = paramvalues.Element(m_hruGroupFieldIndex)
            Dim pGroupValue As IGPValue
            pGroupValue = m_gpUtilities.UnpackGPValue(pGroup)
            If (pGroupValue.IsEmpty) Then
                ' An empty group field gets the plain message "Optional" in its slot, replacing
                ' whatever the internal validation put there.
                Messages.ReplaceMessage(m_hruGroupFieldIndex, "Optional")
            End If
            If (Messages.IsError) Then
            End If

        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Gathers the tables and field names from the parameter values, resolves the tables into Arc
    ''' Hydro layers, then runs LookupReductionWk; every failure is reported as an error message,
    ''' and exceptions are also logged.
    ''' </summary>
    Public Sub Execute(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
                       ByVal envMgr As IGPEnvironmentManager, _
                       ByVal message As IGPMessages) Implements IGPFunction2.Execute

        Dim ht As Hashtable
        Dim pApLayers As ApLayers
        Dim pApLayer As ApLayer
        Dim gpParam As IGPParameter
        Dim pInValue As IGPValue
        Dim groupField As String
        Dim reductionField As String
        Dim pctSubField As String
        Dim toField As String
        Dim consolidate As Boolean
        Dim pValue As IGPValue
        Dim exMessage As String
        Dim pApLayers2 As ApLayers
        Try

            ' Same program manager lookup as in ParameterInfo, repeated here because Execute needs
            ' the manager, the config node and the project name to resolve the tables.
            m_apProgMgr = ApConfigGP.GetProgMgrInMap(m_configNodeName, "ArcHydroTools.xml")

            'check if there are Arc Hydro layers in the ArcMap application
            If m_apProgMgr Is Nothing Then
                m_apProgMgr = New ApProgworkMgr
                m_ahdName = ApConfig.AppPath() & "ArcHydroTools.xml"
                m_configNodeName = m_apProgMgr.LoadXml(m_ahdName)
            Else
                m_ahProjName = m_apProgMgr.pUtils.GetMapElementName(m_apProgMgr.pMxDoc, m_apProgMgr.pMap.Name, m_apProgMgr.pMap)
            End If

            Dim dbgLevel As Integer

            dbgLevel = ApConfigBasic.ProgDebugLevel


            'Set the properties of the ApLayers variable
            ht = New Hashtable
            ' The hashtable maps each layer's tag name to its unpacked value; together with the
            ' layer list it tells the resolver which table each tag refers to.
            pApLayers = New ApLayers
            'SHRUTable
            gpParam = paramvalues.Element(m_hruIndex)
            pInValue = m_gpUtilities.UnpackGPValue(gpParam)
            pApLayer = pApLayers.Create("SHRUTable", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            ht.Add(pApLayer.TagName, pInValue)
            'SHRUReduTable
            gpParam = paramvalues.Element(m_hruReduTableIndex)
            pInValue = m_gpUtilities.UnpackGPValue(gpParam)
            pApLayer = pApLayers.Create("SHRUReduTable", True)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            ht.Add(pApLayer.TagName, pInValue)
            'Modified SHRUTable
            gpParam = paramvalues.Element(m_hruModIndex)
            pInValue = m_gpUtilities.UnpackGPValue(gpParam)
            ' The output table is created with False where the two input tables use True.
            pApLayer = pApLayers.Create("SHRUModTable", False)
            pApLayers.Add(pApLayer, pApLayer.TagName)
            ht.Add(pApLayer.TagName, pInValue)

            'Reduction Field
            gpParam = paramvalues.Element(m_hruReduFieldIndex)
            ' Field parameters are read as their text, i.e. the field name, which
            ' LookupReductionWk looks up in the tables.
            reductionField = m_gpUtilities.UnpackGPValue(gpParam).GetAsText
            'Percent Field
            gpParam = paramvalues.Element(m_pctSubFieldIndex)
            pctSubField = m_gpUtilities.UnpackGPValue(gpParam).GetAsText
            'To Field
            gpParam = paramvalues.Element(m_hruReduToFieldIndex)
            toField = m_gpUtilities.UnpackGPValue(gpParam).GetAsText

            ' Retrieve the consolidate boolean
            gpParam = paramvalues.Element(m_consolidateIndex)
            pValue = m_gpUtilities.UnpackGPValue(gpParam)

            ' fix values that could be passed from the scripts 1-true(1), 2-default, 3-false(1)
            If (pValue.IsEmpty) Then
                consolidate = True
            Else
                If (pValue.GetAsText = "true") Then
                    consolidate = True
                Else
                    consolidate = False
                End If
            End If

            'Group Field
            gpParam = paramvalues.Element(m_hruGroupFieldIndex)
            pValue = m_gpUtilities.UnpackGPValue(gpParam)
            ' A missing value object means no grouping; an empty string tells LookupReductionWk to
            ' skip all group handling.
            If (pValue Is Nothing) Then
                groupField = ""
            Else
                groupField = pValue.GetAsText
            End If

            ' Resolves the layer list against the map and configuration; problems come back
            ' through exMessage rather than as an exception, so it is checked before any table is
            ' touched.
            pApLayers2 = ApConfigGP.GetApLayersByGPValueCollection(m_apProgMgr, m_configNodeName, m_ahProjName, _
                                                                   pApLayers, ht, exMessage, Nothing, "", _
                                                                   False)

            If exMessage <> "" Then
                message.AddError(2, exMessage)
                Exit Sub
            End If

            ' The function's return value is not used here; errors are read from exMessage, which
            ' LookupReductionWk sets through its ByRef argument.
            LookupReductionWk(m_apProgMgr, pApLayers2, reductionField, pctSubField, toField, groupField, _
                                 consolidate, ApConfigBasic.ProgDebugLevel, trackcancel, message, exMessage)

            If exMessage <> "" Then
                message.AddError(2, exMessage)
            End If
        Catch ex As Exception
            ApConfig.Write2Log(ex.ToString, False, -1, True, "", Nothing)
            message.AddError(2, ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' The members ending in 1 below each delegate to the matching interface member, giving the
    ''' same results under a second name.
    ''' </summary>
    Public Function GetRenderer1(ByVal pParam As IGPParameter) As Object
        Return Nothing
    End Function

    Public ReadOnly Property ParameterInfo1 As IArray
        Get
            Return ParameterInfo
        End Get
    End Property

    Public ReadOnly Property DialogCLSID1 As UID
        Get
            Return DialogCLSID
        End Get
    End Property

    Public ReadOnly Property DisplayName1 As String
        Get
            Return DisplayName
        End Get
    End Property

    Public Sub Execute1(ByVal paramvalues As IArray, ByVal trackcancel As ITrackCancel, _
                        ByVal envMgr As IGPEnvironmentManager, _
                        ByVal message As IGPMessages)
        Execute(paramvalues, trackcancel, envMgr, message)
    End Sub

    Public ReadOnly Property FullName1 As IName
        Get
            Return FullName
        End Get
    End Property

    Public ReadOnly Property HelpContext1 As Integer
        Get
            Return HelpContext
        End Get
    End Property

    Public ReadOnly Property HelpFile1 As String
        Get
            Return HelpFile
        End Get
    End Property

    Public Function IsLicensed1() As Boolean
        Return IsLicensed()
    End Function

    Public ReadOnly Property MetadataFile1 As String
        Get
            Return MetadataFile
        End Get
    End Property

    Public ReadOnly Property Name1 As String
        Get
            Return Name
        End Get
    End Property

    Public Function Validate1(ByVal paramvalues As IArray, ByVal updateValues As Boolean, _
                              ByVal envMgr As IGPEnvironmentManager) As IGPMessages
        Return Validate(paramvalues, updateValues, envMgr)
    End Function


    ''' <summary>
    ''' Copies the input table into the output table, then processes each lookup row whose from and
    ''' to values are both non-null; returns the error text, also placed in exMessage, on failure or
    ''' cancellation, and Nothing once all lookup rows are processed.
    ''' </summary>
    Public Function LookupReductionWk(ByVal apProgMgr As ApProgworkMgr, _
                               ByVal apLayers As ApLayers, _
                               ByVal reductionField As String, _
                               ByVal pctSubField As String, _
                               ByVal toField As String, _
                               ByVal groupField As String, _
                               ByVal consolidate As Boolean, _
                               ByVal debug As Integer, _
                               ByRef trackcancel As ITrackCancel, _
                               ByRef messages As IGPMessages, _
                               ByRef exMessage As String) As String

        Dim pGPUtils As IGPUtilities2 = New GPUtilitiesClass
        Dim pApLayer As ApLayer
        Dim pDataset As IDataset
        Dim pTable As ITable
        Dim pReduTable As ITable
        Dim pSrcCursor As ICursor
        Dim pDestCursor As ICursor
        Dim pUpdateCursor As ICursor
        Dim pRow As IRow
        Dim pOpRow As IRow
        Dim subFieldIndex As Long
        Dim fromFieldIndex As Long
        Dim subGroupFieldIndex As Long
        Dim subFieldIndexGroup As Long
        Dim fromFieldIndexGroup As Long
        Dim stepProg As IStepProgressor
        Dim fromType As Boolean = False
        Dim groupType As Boolean = False
        Dim pDatasetCopy As IDataset
        Dim variantArray As IVariantArray
        Dim pGPResult As IGeoProcessorResult
        Dim pOuTable As ITable
        Dim subAreaPctValue As Double
        Dim pUpdateRow As IRow
        Dim hForConsolidate As Hashtable


        Try

            'Get the SHRUTable
            pApLayer = apLayers.GetApLayerByTagName("SHRUTable")
            pTable = pApLayer.pTable
            ' Held as a dataset so its workspace path and name can be given to the copy tool
            ' below.
            pDatasetCopy = pTable
            pApLayer.Fields.UpdateFieldsIndex(pTable)


            ' A named group field must exist in the input table, or the method stops before
            ' anything is copied.
            If groupField <> "" Then
                If pTable.FindField(groupField) = -1 Then
                    exMessage = groupField & " field not found in " & pApLayer.Name
                    Return exMessage
                End If
            End If

            ' These indexes come from the input table but are also used to read and write
            ' percentages on rows of the output table.
            subFieldIndex = pTable.FindField(pctSubField)
            fromFieldIndex = pTable.FindField(reductionField)

            'Check if the type of fromField is integer or string
            If pTable.Fields.Field(fromFieldIndex).Type = esriFieldType.esriFieldTypeString Then
                fromType = True
            End If

            'Get the SHRUReduTable
            pApLayer = apLayers.GetApLayerByTagName("SHRUReduTable")
            pReduTable = pApLayer.pTable
            pDataset = pReduTable

            'Check if the type of groupField is integer or string
            If groupField <> "" Then
                ' The group field's type is taken from the lookup table, so group values are
                ' quoted when that column is a string.
                subGroupFieldIndex = pReduTable.FindField(groupField)
                If (pReduTable.Fields.Field(subGroupFieldIndex).Type = esriFieldType.esriFieldTypeString) Then
                    groupType = True
                End If
            End If

            If pReduTable.FindField(reductionField) = -1 Then
                exMessage = reductionField & " field not found in " & pApLayer.Name
                Return exMessage
            End If


            ' get the field indexes
            subFieldIndexGroup = pReduTable.FindField(reductionField)
            fromFieldIndexGroup = pReduTable.FindField(toField)

            'Get the SHRUModTable
            pApLayer = apLayers.GetApLayerByTagName("SHRUModTable")
            pOuTable = pApLayer.pTable
            pDataset = pOuTable

            ' copy SHRUTable into Modified SHRUTable
            Dim pgpIntersect As GeoProcessor
            pgpIntersect = New GeoProcessor
            variantArray = New VarArray
            ' CopyRows takes the full input path and the full output path, so the output table
            ' becomes a fresh copy of the input table.
            variantArray.Add(pDatasetCopy.Workspace.PathName & "\" & pDatasetCopy.BrowseName)
            variantArray.Add(pDataset.Workspace.PathName & "\" & pDataset.BrowseName)
            pGPResult = pgpIntersect.Execute("CopyRows_management", variantArray, trackcancel)
            ' A maximum severity of 2 or more means the copy failed; its messages are returned and
            ' nothing is reduced.
            If pGPResult.MaxSeverity >= 2 Then
                exMessage = GDBHelper.ReturnGPMessages(pGPResult)
                Return exMessage
            End If

            ' open the copied table again to get the added columns
            pOuTable = pGPUtils.OpenTableFromString(pDataset.Workspace.PathName & "\" & pDataset.BrowseName)

            ' create cursor to loop through records in the reduction table
            Dim totalRecords As Long
            ' The row count only sets the progress range; each lookup row advances it by one step,
            ' skipped or not.
            totalRecords = pReduTable.RowCount(Nothing)
            pSrcCursor = pReduTable.Search(Nothing, False)
            pRow = pSrcCursor.NextRow

            Try
                ' A cancel tracker that is not a step progressor makes this cast fail; the error
                ' is swallowed and progress display is skipped.
                If Not trackcancel Is Nothing Then
                    stepProg = trackcancel
                End If
            Catch ex As Exception

            End Try

            If Not stepProg Is Nothing Then
                stepProg.MinRange = 0
                stepProg.MaxRange = CInt(totalRecords)
                stepProg.StepValue = 1
                stepProg.Message = "Reducing by lookup.."
                stepProg.Position = 0
                stepProg.Show()
            End If

            messages.AddMessage("Reducing by lookup..")

            'Check if the combination of hru and to type exists
            hForConsolidate = New Hashtable

            Dim hKey As String


            While (Not pRow Is Nothing)
                Dim pFilterForLu As IQueryFilter

                Dim hruValueForShi As Object
                Dim hruValueForLu As Object

                Dim hruClause As String
                Dim hruClauseForLu As String

                Dim groupValue As Object

                Dim sumSubFieldValue As Double
                Dim percentSubFieldValue As Object

                If Not trackcancel Is Nothing Then
                    If (trackcancel.Continue = False) Then
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If

                ' Per-row values are reset each pass because the variables are declared inside the
                ' loop and would otherwise keep the previous row's values.
                hruValueForShi = Nothing
                groupValue = Nothing

                hruClause = ""
                hruClauseForLu = ""

                sumSubFieldValue = 0
                subAreaPctValue = 0

                pFilterForLu = New QueryFilter

                'Check if the fields of to and from type are of integer type or char
                hruValueForShi = pRow.Value(fromFieldIndexGroup)
                hruValueForLu = pRow.Value(subFieldIndexGroup)
                ' A null from or to value leaves both clauses empty, so the row is skipped apart
                ' from its progress step.
                If Not (IsDBNull(hruValueForShi)) And Not (IsDBNull(hruValueForShi)) And Not (IsDBNull(hruValueForLu)) Then
                    If fromType Then
                        ' Embedded single quotes are doubled, so a value A'B becomes the literal
                        ' 'A''B'.
                        hruClause = reductionField & " = '" & Replace(CStr(hruValueForShi), "'", "''") & "'"
                        hruClauseForLu = reductionField & " = '" & Replace(CStr(hruValueForLu), "'", "''") & "'"
                    Else
                        ' Numeric values are concatenated unquoted, so a from value of 3 gives the
                        ' clause "<field> = 3".
                        hruClause = reductionField & " = " & hruValueForShi
                        hruClauseForLu = reductionField & " = " & hruValueForLu
                    End If

                    If groupField <> "" Then
                        groupValue = pRow.Value(subGroupFieldIndex)

                        ' A null group value adds no group condition, so that pair then matches
                        ' rows of every group.
                        If Not IsDBNull(groupValue) Then
                            If groupType Then
                                hruClause = hruClause & " AND " & groupField & " = '" & Replace(CStr(groupValue), "'", "''") & "'"
                                hruClauseForLu = hruClauseForLu & " AND " & groupField & " = '" & Replace(CStr(groupValue), "'", "''") & "'"
                            Else
                                hruClause = hruClause & " AND " & groupField & " = " & groupValue
                                hruClauseForLu = hruClauseForLu & " AND " & groupField & " = " & groupValue
                            End If
                        End If
                    End If

                End If

                If hruClause <> "" And hruClauseForLu <> "" Then

                    'hkey for checking the combination of from and to in the reduction for all groups
                    hKey = hruClauseForLu & ":" & hruClause
                    ' Example: two lookup rows both mapping 3 to 7 in the same group give the same
                    ' key, and the second is skipped.
                    If Not hForConsolidate.ContainsKey(hKey) Then
                        ' Different clauses mean a true from/to pair; identical clauses mean the
                        ' row maps a category to itself, handled in the Else branch as a merge of
                        ' duplicate rows.
                        If hruClauseForLu <> hruClause Then

                            'Sum the subarea values
                            pFilterForLu.WhereClause = hruClauseForLu
                            ' The sum is read from the input table, which this method never
                            ' writes, so it reflects the original percentages even after earlier
                            ' pairs changed the output table.
                            pDestCursor = pTable.Search(pFilterForLu, False)

                            pOpRow = pDestCursor.NextRow()
                            While (Not pOpRow Is Nothing)
                                percentSubFieldValue = pOpRow.Value(subFieldIndex)
                                If Not IsDBNull(percentSubFieldValue) Then
                                    sumSubFieldValue += percentSubFieldValue
                                End If
                                pOpRow = pDestCursor.NextRow()
                            End While
                            If Not pDestCursor Is Nothing Then
                                Marshal.ReleaseComObject(pDestCursor)
                                pDestCursor = Nothing
                            End If
                            If consolidate Then

                                'Filters for updating the record that receives the consolidated value
                                pFilterForLu.WhereClause = hruClause
                                ' Example: source rows hold 10 and 5, so the sum is 15, and target
                                ' rows hold 20 and 30; the first target row returned, say the one
                                ' of 20, gets 35.
                                pUpdateCursor = pOuTable.Search(pFilterForLu, False)
                                pUpdateRow = pUpdateCursor.NextRow
                                If (Not pUpdateRow Is Nothing) Then
                                    ' Only one target row is written, its own percentage (a null one
                                    ' counts as zero) plus the sum. Any other target rows keep their
                                    ' old values.
                                    subAreaPctValue = 0
                                    If Not IsDBNull(pUpdateRow.Value(subFieldIndex)) Then subAreaPctValue = pUpdateRow.Value(subFieldIndex)
                                    pUpdateRow.Value(subFieldIndex) = subAreaPctValue + sumSubFieldValue
                                    pUpdateRow.Store()
                                End If

                                If Not pUpdateCursor Is Nothing Then
                                    Marshal.ReleaseComObject(pUpdateCursor)
                                    pUpdateCursor = Nothing
                                End If

                                If (Not pUpdateRow Is Nothing) Then
                                    Dim oidQF As IQueryFilter
                                    oidQF = New QueryFilter
                                    oidQF.WhereClause = hruClauseForLu
                                    Try
                                        ' Source rows are deleted only once a target row holds their
                                        ' sum. If no target row exists, they stay as they are. A
                                        ' failed delete ends the run with its error.
                                        pOuTable.DeleteSearchedRows(oidQF)
                                    Catch ex As Exception
                                        exMessage = ex.ToString
                                        Return exMessage
                                    End Try
                                End If

                            Else

                                ' Without consolidation the from rows keep their percentages and
                                ' only their category changes: a table view selects them with the
                                ' from clause still set on the filter, CalculateField writes the
                                ' to value into the reduction field, and the view is then deleted.
                                variantArray = New VarArray
                                variantArray.Add(pDataset.Workspace.PathName & "\" & pDataset.BrowseName)
                                variantArray.Add(pDataset.BrowseName & "_VIEW")
                                variantArray.Add(pFilterForLu.WhereClause)
                                pGPResult = pgpIntersect.Execute("MakeTableView_management", variantArray, trackcancel)

                                variantArray = New VarArray
                                variantArray.Add(pDataset.BrowseName & "_VIEW")
                                variantArray.Add(reductionField)
                                ' A string to value is wrapped in double quotes so the field
                                ' calculation sees a text literal; a value A becomes "A".
                                If fromType Then
                                    variantArray.Add("""" & hruValueForShi & """")
                                Else
                                    variantArray.Add(hruValueForShi)
                                End If

                                pGPResult = pgpIntersect.Execute("CalculateField_management", variantArray, trackcancel)

                                variantArray = New VarArray
                                variantArray.Add(pDataset.BrowseName & "_VIEW")
                                pgpIntersect.Execute("Delete_management", variantArray, trackcancel)

                            End If

                        Else
                            'Filters for updating and deleting records that are being consolidated
                            pFilterForLu.WhereClause = hruClause

                            pUpdateCursor = pOuTable.Search(pFilterForLu, False)
                            Dim statsObjc As IDataStatistics
                            Dim dataStatistics As IStatisticsResults
                            statsObjc = New DataStatistics
                            statsObjc.Field = pctSubField
                            statsObjc.Cursor = pUpdateCursor
                            dataStatistics = statsObjc.Statistics
                            ' Example: rows holding 10 and 20 give a maximum of 20 and a sum of
                            ' 30.
                            subAreaPctValue = dataStatistics.Maximum
                            sumSubFieldValue = dataStatistics.Sum

                            If Not pUpdateCursor Is Nothing Then
                                Marshal.ReleaseComObject(pUpdateCursor)
                                pUpdateCursor = Nothing
                            End If

                            ' The maximum is rounded to 8 places and written with the invariant
                            ' culture so the clause always uses a dot as decimal separator; with
                            ' the example, rows at or below 20 match and the first returned gets
                            ' 30.
                            pFilterForLu.WhereClause = hruClause & " AND " & pctSubField & " <= " & Math.Round(subAreaPctValue, 8).ToString(System.Globalization.CultureInfo.InvariantCulture)
                            pUpdateCursor = pOuTable.Search(pFilterForLu, False)
                            pUpdateRow = pUpdateCursor.NextRow

                            If (Not pUpdateRow Is Nothing) Then
                                pUpdateRow.Value(subFieldIndex) = sumSubFieldValue
                                pUpdateRow.Store()
                            End If

                            If Not pUpdateCursor Is Nothing Then
                                Marshal.ReleaseComObject(pUpdateCursor)
                                pUpdateCursor = Nothing
                            End If

                            If (Not pUpdateRow Is Nothing) Then
                                Dim oidQF As IQueryFilter
                                oidQF = New QueryFilter
                                ' The kept row is excluded by OID, so all other rows of the same
                                ' category, and of the same group when grouping applies, are
                                ' removed. A failed delete ends the run with its error.
                                oidQF.WhereClause = hruClause & " AND " & pOuTable.OIDFieldName & " <> " & pUpdateRow.OID
                                Try
                                    pOuTable.DeleteSearchedRows(oidQF)
                                Catch ex As Exception
                                    exMessage = ex.ToString
                                    Return exMessage
                                End Try
                            End If

                        End If

                        ' The pair is recorded only after its work is done, so an early return
                        ' leaves it unrecorded.
                        hForConsolidate.Add(hruClauseForLu & ":" & hruClause, hruClauseForLu & ":" & hruClause)

                    End If

                End If

                If Not stepProg Is Nothing Then
                    stepProg.Step()
                End If
                pRow = pSrcCursor.NextRow

            End While
            ' Setting the cursor to Nothing after release keeps the Finally block from releasing
            ' it again.
            If Not pSrcCursor Is Nothing Then

                'release com object
                Marshal.ReleaseComObject(pSrcCursor)
                pSrcCursor = Nothing
            End If

            If Not stepProg Is Nothing Then
                stepProg.Hide()
            End If
        Catch ex As Exception
            ' The full exception text, not just its message, becomes the returned error and the
            ' ByRef exMessage.
            exMessage = ex.ToString
            Return exMessage
        Finally
            ' Releases any cursor still open after an exception or an early return inside the
            ' loop.
            If Not pDestCursor Is Nothing Then
                Marshal.ReleaseComObject(pDestCursor)
                pDestCursor = Nothing
            End If

            If Not pUpdateCursor Is Nothing Then
                Marshal.ReleaseComObject(pUpdateCursor)
                pUpdateCursor = Nothing
            End If
            If Not pSrcCursor Is Nothing Then

                'release com object
                Marshal.ReleaseComObject(pSrcCursor)
                pSrcCursor = Nothing
            End If
        End Try
    End Function

#End Region


End Class
